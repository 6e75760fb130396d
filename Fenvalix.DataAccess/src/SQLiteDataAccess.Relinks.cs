/*
 * Moves foreign-key references from one record ID to another across the SQLite tables, so rows
 * that pointed at an old document, source, repository, subject or other owner point at a
 * replacement, and looks up name-list entries by their exact text. Each relink method builds a
 * parameterized UPDATE with @CurrentID for the old ID and @TargetID for the new one, then runs it
 * on the shared _ClzConnection. On an exception a method logs it, shows an error dialog through
 * _DialogService and returns false; otherwise it returns true, including when no rows matched.
 * Methods that touch several tables run them one at a time and stop at the first failure. The
 * external-sync relink first reads candidate rows and updates only those whose file is not already
 * linked to the new ID.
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
        /// Repoints every DOCUMENT row whose REPOSITORYID equals oldReposID to newReposID; if no
        /// row has the old ID, the UPDATE changes nothing and the result is still true.
        /// </summary>
        public bool RelinkDocumentReposLinks(long oldReposID, long newReposID)
        {
            try
            {
                string cmmnd = @"UPDATE DOCUMENT SET REPOSITORYID = @TargetID WHERE REPOSITORYID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldReposID, TargetID = newReposID };

                // The UPDATE runs through Dapper's Query, and the returned rows are not used. The
                // cast to object is required because prms is dynamic, and C# cannot dynamically
                // dispatch an extension method such as Query.
                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                // The exception is logged and reported to the user rather than rethrown, so
                // callers learn of the failure only from the false return.
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable to relink document - repository links.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Same pattern as the repository relink, applied to DOCUMENT.SOURCEID.
        /// </summary>
        public bool RelinkDocumentSourceLinks(long oldSourceID, long newSourceID)
        {
            try
            {
                string cmmnd = @"UPDATE DOCUMENT SET SOURCEID = @TargetID WHERE SOURCEID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldSourceID, TargetID = newSourceID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable to relink document - source links.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Moves subject-to-document link rows from oldSubjectID to newSubjectID; only SUBJECTID
        /// changes, so each link keeps its DOCUMENTID.
        /// </summary>
        public bool RelinkSubjDocLinks(long oldSubjectID, long newSubjectID)
        {
            try
            {
                string cmmnd = @"UPDATE SUBJECTDOCUMENTLINK SET SUBJECTID = @TargetID WHERE SUBJECTID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldSubjectID, TargetID = newSubjectID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable to relink subject - information record links.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Reassigns a subject's assertions in three tables in a fixed order: event, family, then
        /// subject-group assertions. Each UPDATE has its own try block, so a failure in a later
        /// table returns false after the earlier tables were already changed; nothing in this
        /// method undoes those earlier updates.
        /// </summary>
        public bool RelinkAssertions(long oldSubjectID, long newSubjectID)
        {
            // Event Assertions
            try
            {
                string cmmnd = @"UPDATE EVENTASSERTION SET SUBJECTID = @TargetID WHERE SUBJECTID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldSubjectID, TargetID = newSubjectID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink event assertions.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            // FamilyAssertions
            try
            {
                string cmmnd = @"UPDATE FAMILYASSERTION SET SUBJECTID = @TargetID WHERE SUBJECTID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldSubjectID, TargetID = newSubjectID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink family assertions.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            // SubjectGroupAssertions
            try
            {
                string cmmnd = @"UPDATE SUBJECTGROUPASSERTION SET SUBJECTID = @TargetID WHERE SUBJECTID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldSubjectID, TargetID = newSubjectID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink group assertions.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Moves external-sync rows of one record type from oldID to newID, but skips any row whose
        /// SYNCFILEID is already linked to newID for the same type, so one file never gains a
        /// second row for the new ID. Example: old ID 5 has rows for files A and B, and new ID 9
        /// already has file A; only the B row is changed to 9, while the A row stays on 5.
        /// </summary>
        public bool RelinkExtSyncs(long oldID, long newID, ESyncType syncType)
        {
            // can be records with both the same oldID and the same file:
            try
            {
                /* which ones already exist with the same file (the ones with the new linkID and the desired file)?  
                 * dump those, thus leaving the others with the old link ID */
                string cmmnd = @"SELECT es1.SYNCID as SYNCID, es1.CLOOZID as CLOOZID, es2.SYNCFILEID as file2, es2.CLOOZID as cloozid2, es2.CLOOZRECTYPE as crectype2 FROM EXTERNALSYNC es1 LEFT JOIN(SELECT * FROM EXTERNALSYNC WHERE CLOOZID = @TargetID) es2 ON(es1.CLOOZRECTYPE = es2.CLOOZRECTYPE AND es1.SYNCFILEID = es2.SYNCFILEID) WHERE es1.CLOOZRECTYPE = @STYPE AND es1.CLOOZID = @CurrentID; ";
                // STYPE restricts both the outer rows and the joined rows to the given sync type,
                // passed as its integer enum value.
                dynamic prms = new { CurrentID = oldID, TargetID = newID, STYPE = (int)syncType };

                // The LEFT JOIN yields at least one row per old-ID sync row, and cloozid2 is null
                // when the new ID has no row for the same type and file. If the new ID has several
                // rows for one file, the old row appears once per match, but every copy has a
                // non-null cloozid2 and is skipped.
                var data = this._ClzConnection.Query(cmmnd, (object)prms);

                // reset all remaining cloozids (they already have been linked to file 1)
                string cmmnd2 = @"UPDATE EXTERNALSYNC SET CLOOZID = @TargetID WHERE SYNCID = @SYNCID; ";
                // Updates are issued one row at a time by SYNCID after the SELECT has been read
                // into memory (Dapper buffers by default), so changing CLOOZID does not alter the
                // set being iterated.
                foreach (var d in data)
                {
                    long? lnkID2 = d.cloozid2; // check if cloozid2 is null, i.e., there is no target to conflict with (only update the ones meeting this criterion)
                    // A null SYNCID falls back to 0, which then becomes the SYNCID the UPDATE
                    // targets.
                    long syncID = d.SYNCID ?? 0;
                    dynamic prms2 = new { SYNCID = syncID, TargetID = newID };

                    if (lnkID2 == null)
                    {
                        this._ClzConnection.Query(cmmnd2, (object)prms2);
                    }
                }
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink external synchronizations.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Repoints research-target links of one target type from oldID to newID. Only the six
        /// listed target types run the UPDATE; any other type falls to the default branch, changes
        /// nothing and still returns true.
        /// </summary>
        public bool RelinkResearchLinks(long oldID, long newID, EResearchTargetType objTargetType)
        {
            try
            {
                // Matching on TARGETTYPE as well as TARGETID leaves untouched any links of other
                // target types that share the same numeric ID.
                string cmmnd = @"UPDATE RESEARCHTARGETLINK SET TARGETID = @TargetID WHERE TARGETID = @CurrentID AND TARGETTYPE = @objTT; ";
                dynamic prms = new { CurrentID = oldID, TargetID = newID, objTT = (int)objTargetType };
                switch (objTargetType)
                {
                    case EResearchTargetType.etGeneral:
                    case EResearchTargetType.Subject:
                    case EResearchTargetType.etDocument:
                    case EResearchTargetType.etTopicOrEvent:
                    case EResearchTargetType.etEventAssertion:
                    case EResearchTargetType.etFamilyAssertion:
                        this._ClzConnection.Query(cmmnd, (object)prms);
                        break;
                    default:
                        break;
                }
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink Research Objectives.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Repoints media attachments owned by oldID to newID. Only rows whose ATTACHTYPE equals
        /// the integer value of ownerType change, so owners of a different kind with the same ID
        /// are not affected.
        /// </summary>
        public bool RelinkMediaLinks(long oldID, long newID, EMediaOwnerType ownerType)
        {
            try
            {
                int omType = (int)ownerType;
                string cmmnd = @"UPDATE OWNERMEDIALINK SET ATTACHID = @TargetID WHERE ATTACHID = @CurrentID AND ATTACHTYPE = @omType; ";
                dynamic prms = new { CurrentID = oldID, TargetID = newID, omType = omType };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink media links.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Repoints SOURCE rows from one repository to another; RelinkDocumentReposLinks does the
        /// same for DOCUMENT.
        /// </summary>
        public bool RelinkSourceReposLinks(long oldID, long newID)
        {
            try
            {
                string cmmnd = @"UPDATE SOURCE SET REPOSITORYID = @TargetID WHERE REPOSITORYID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldID, TargetID = newID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink repository links in Source.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Takes nullable IDs, which are sent as database nulls. A null oldDocumentID matches no
        /// rows, since DOCUMENTID = NULL is never true in SQL; a null newDocumentID with a real old
        /// ID clears DOCUMENTID on the matching links.
        /// </summary>
        public bool RelinkDocSubjectDocumentLinks(long? oldDocumentID, long? newDocumentID)
        {
            try
            {
                string cmmnd = @"UPDATE SUBJECTDOCUMENTLINK SET DOCUMENTID = @TargetID WHERE DOCUMENTID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldDocumentID, TargetID = newDocumentID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable to relink subject / information record links.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Moves every row citing oldDocumentID to newDocumentID across six tables in order: EVENT,
        /// FAMILYGROUP and SUBJECTGROUP, then the event, family and subject-group assertion tables.
        /// The first failing table ends the method with false, and the tables before it stay
        /// updated.
        /// </summary>
        public bool RelinkDocAssertions(long? oldDocumentID, long? newDocumentID)
        {
            try
            {
                string cmmnd = @"UPDATE EVENT SET DOCUMENTID = @TargetID WHERE DOCUMENTID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldDocumentID, TargetID = newDocumentID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink events.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            // FamilyGroup
            try
            {
                string cmmnd = @"UPDATE FAMILYGROUP SET DOCUMENTID = @TargetID WHERE DOCUMENTID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldDocumentID, TargetID = newDocumentID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink event assertions.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            // SubjectGroup
            try
            {
                string cmmnd = @"UPDATE SUBJECTGROUP SET DOCUMENTID = @TargetID WHERE DOCUMENTID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldDocumentID, TargetID = newDocumentID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink event assertions.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            // Event Assertions
            try
            {
                string cmmnd = @"UPDATE EVENTASSERTION SET DOCUMENTID = @TargetID WHERE DOCUMENTID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldDocumentID, TargetID = newDocumentID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink event assertions.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            // FamilyAssertions
            try
            {
                string cmmnd = @"UPDATE FAMILYASSERTION SET DOCUMENTID = @TargetID WHERE DOCUMENTID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldDocumentID, TargetID = newDocumentID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink family assertions.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            // SubjectGroupAssertions
            try
            {
                string cmmnd = @"UPDATE SUBJECTGROUPASSERTION SET DOCUMENTID = @TargetID WHERE DOCUMENTID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldDocumentID, TargetID = newDocumentID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink group assertions.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Repoints search-result links from one document to another, with the same null handling
        /// as RelinkDocSubjectDocumentLinks.
        /// </summary>
        public bool RelinkDocSearchResultLinks(long? oldDocumentID, long? newDocumentID)
        {
            try
            {
                string cmmnd = @"UPDATE SEARCHRESULTLINK SET DOCUMENTID = @TargetID WHERE DOCUMENTID = @CurrentID; ";
                dynamic prms = new { CurrentID = oldDocumentID, TargetID = newDocumentID };

                this._ClzConnection.Query(cmmnd, (object)prms);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable relink search results.",
                    "Contact Fenvalix support.", e, true);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Finds the NAMEID of an entry whose text and subject type match exactly, in one of four
        /// lookup tables chosen by tableNo (1 to 4). Returns null when tableNo is out of range or
        /// no entry matches. If several entries match, FirstOrDefault takes the first row the query
        /// yields. Example: tableNo 3 queries NAME3LOOKUP.
        /// </summary>
        public long? GetNameIDfromText(string nameText, int subjectType, int tableNo)
        {
            long? listID = null;

            switch (tableNo)
            {
                case 1:
                    // The where clause uses named parameters, so nameText is bound as a value and
                    // not spliced into the SQL text.
                    NAME1LOOKUP n = _ClzConnection.GetList<NAME1LOOKUP>("where NAMETEXT = @NText and SUBJECTTYPE = @SubjType", new { NText = nameText, SubjType = subjectType }).FirstOrDefault();
                    if (n != null) listID = n.NAMEID;
                    break;
                case 2:
                    NAME2LOOKUP n2 = _ClzConnection.GetList<NAME2LOOKUP>("where NAMETEXT = @NText and SUBJECTTYPE = @SubjType", new { NText = nameText, SubjType = subjectType }).FirstOrDefault();
                    if (n2 != null) listID = n2.NAMEID;
                    break;
                case 3:
                    NAME3LOOKUP n3 = _ClzConnection.GetList<NAME3LOOKUP>("where NAMETEXT = @NText and SUBJECTTYPE = @SubjType", new { NText = nameText, SubjType = subjectType }).FirstOrDefault();
                    if (n3 != null) listID = n3.NAMEID;
                    break;
                case 4:
                    NAME4LOOKUP n4 = _ClzConnection.GetList<NAME4LOOKUP>("where NAMETEXT = @NText and SUBJECTTYPE = @SubjType", new { NText = nameText, SubjType = subjectType }).FirstOrDefault();
                    if (n4 != null) listID = n4.NAMEID;
                    break;
                default:
                    break;
            }

            return listID;
        }

        /// <summary>
        /// Returns every entry in the chosen lookup table whose text and subject type match
        /// exactly, as list items that carry labels from the information type for infoTypeCode. An
        /// out-of-range tableNo returns null, while a valid table with no match returns an empty
        /// list.
        /// </summary>
        public IList<ListItemContentModel> GetNameListFromText(string nameText, int subjectType, int tableNo, long infoTypeCode)
        {
            // The information type is read once, before the table is chosen, and shared by every
            // item built below.
            INFORMATIONTYPE InfoType = GetInformationTypeByCode(infoTypeCode);
            string selectCmmnd;
            switch (tableNo)
            {
                case 1:
                    selectCmmnd = "SELECT nm.NAMEID as VALUEID, nm.NAMETEXT as VALUE FROM NAME1LOOKUP nm WHERE nm.SUBJECTTYPE = @SubjType AND NAMETEXT = @nameTxt;";
                    break;
                case 2:
                    selectCmmnd = "SELECT nm.NAMEID as VALUEID, nm.NAMETEXT as VALUE FROM NAME2LOOKUP nm WHERE nm.SUBJECTTYPE = @SubjType AND NAMETEXT = @nameTxt;";
                    break;
                case 3:
                    selectCmmnd = "SELECT nm.NAMEID as VALUEID, nm.NAMETEXT as VALUE FROM NAME3LOOKUP nm WHERE nm.SUBJECTTYPE = @SubjType AND NAMETEXT = @nameTxt;";
                    break;
                case 4:
                    selectCmmnd = "SELECT nm.NAMEID as VALUEID, nm.NAMETEXT as VALUE FROM NAME4LOOKUP nm WHERE nm.SUBJECTTYPE = @SubjType AND NAMETEXT = @nameTxt;";
                    break;
                default:
                    return null;
            }

            // The aliases VALUEID and VALUE give all four table queries the same column names, so
            // the single projection below works for any of them.
            IEnumerable<dynamic> names = _ClzConnection.Query(selectCmmnd, new { SubjType = subjectType, nameTxt = nameText });
            // Each row becomes an item flagged as a lookup-table entry. TableType is tableNo cast
            // to EContentListTable, so table 2 maps to the enum member with value 2. Null labels
            // on the information type become empty strings, and UseCount is left null.
            IList<ListItemContentModel> nList = names.Select(t => new ListItemContentModel
            {
                LookupID = (long)t.VALUEID,
                Text = (string)t.VALUE,
                InfoTypeCode = infoTypeCode,
                InfoTypeLabel = InfoType.LABEL ?? "",
                ReportingLabel = InfoType.REPORTINGLABEL ?? "",
                ReportingPriority = InfoType.REPORTINGPRIORITY,
                SubjectType = (ESubjectType)subjectType,
                IsLookupTableType = true,
                TableType = (EContentListTable)tableNo,
                UseCount = null
            }).ToList();

            return nList;
        }
    }
}
