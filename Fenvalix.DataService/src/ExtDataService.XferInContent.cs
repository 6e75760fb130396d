using System;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Input;
using System.Collections.Generic;
using System.Threading.Tasks;

using Dapper;
using DevExpress.Mvvm;
using Microsoft.Win32;
using Newtonsoft.Json;

using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.AccessSupport;
using RESEARCHTARGETLINK = Fenvalix.DataAccess.RESEARCHTARGETLINK;
using DOCUMENTCOMMONCONTENT = Fenvalix.DataAccess.DOCUMENTCOMMONCONTENT;
using DOCUMENTDETAILSCONTENT = Fenvalix.DataAccess.DOCUMENTDETAILSCONTENT;
using EVENT = Fenvalix.DataAccess.EVENT;
using FAMILYGROUP = Fenvalix.DataAccess.FAMILYGROUP;
using INFORMATIONTYPE = Fenvalix.Models.INFORMATIONTYPE;
using RESEARCHTASK = Fenvalix.DataAccess.RESEARCHTASK;
using SEARCHRESULTLINK = Fenvalix.DataAccess.SEARCHRESULTLINK;
using SOURCEFIELDCONTENT = Fenvalix.DataAccess.SOURCEFIELDCONTENT;
using SUBJECTGROUP = Fenvalix.DataAccess.SUBJECTGROUP;

namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {
        #region Transfer Methods

        /* These methods are only used for the unusual case of transferring objects not directly bound 
        by X-ref tables to the primary record.  Full pk references are used to locate a referenced item,
        to be replaced with the proper link to the new index upon addition to the database. */

        #region ResearchTask for External Import
        private string SetupSearchParamsStr(List<RESEARCHTARGETLINK> allTargets, List<TLinkModel> newLinks = null)
        {
            // Holds the returned text: for each distinct note, an optional note line followed by a
            // 'Targeted Subjects:' line of names, each name followed by '; '.
            StringBuilder searchParamStr = new StringBuilder();
            // Keys are target DETAILNOTES, with null folded to empty. Values are the display names
            // of the subjects whose targets share that note.
            Dictionary<string, List<string>> summaryDict = new Dictionary<string, List<string>>();

            /*For imports, only target LINKS that were selected for import will be included in the search params.
             * For dictionary exports via xlsx+xml, all targets will be included (link list == null). */
            if (newLinks != null)
            {
                // Each link contributes at most one name, because the inner loop stops at the
                // first target whose TARGETID equals the link's current subject ID. Every LinkID
                // must be a key in _subjectTransfers.XferDict, or the indexer throws
                // KeyNotFoundException, which nothing here catches.
                foreach (TLinkModel link in newLinks)
                {
                    foreach (RESEARCHTARGETLINK target in allTargets)
                    {
                        TransferObj tObj = _subjectTransfers.XferDict[link.LinkID];
                        //select the target link if the linked subject was new or needed an update. (was selected for import)
                        if (tObj.IsNew || tObj.NeedsUpdate || tObj.IsSelected) 
                        {
                            if (tObj.CurrentID == target.TARGETID)
                            {
                                // The subject is read from the current database, so TARGETID must
                                // already be a current ID. Other surnames follow the name after
                                // two spaces, in brackets.
                                SUBJECTVM s = _dataService.GetSubject(target.TARGETID);
                                string nStr = _dataService.BuildFullName(
                                    s.Name1, s.Name2, s.Name3, s.Name4, (ESubjectType)s.SUBJECTTYPE);
                                if (!string.IsNullOrEmpty(s.OTHERSURNAMES)) { nStr = nStr + "  [" + s.OTHERSURNAMES + "]"; }

                                // A target whose DETAILNOTES is null is grouped under an empty
                                // note, since Dictionary rejects a null key. Targets sharing the same detail
                                // notes are grouped under one heading, so the string lists each
                                // distinct note once with all of its subjects.
                                string noteKey = target.DETAILNOTES ?? "";
                                if (summaryDict.ContainsKey(noteKey))
                                {
                                    summaryDict[noteKey].Add(nStr);
                                    break;
                                }
                                else
                                {
                                    summaryDict.Add(noteKey, new List<string>());
                                    summaryDict[noteKey].Add(nStr);
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            else
            {
                // With no link list, every target is summarized, using the same naming and note
                // grouping but no selection check.
                foreach (RESEARCHTARGETLINK target in allTargets)
                {
                    SUBJECTVM s = _dataService.GetSubject(target.TARGETID);
                    string nStr = _dataService.BuildFullName(
                        s.Name1, s.Name2, s.Name3, s.Name4, (ESubjectType)s.SUBJECTTYPE);
                    if (!string.IsNullOrEmpty(s.OTHERSURNAMES)) { nStr = nStr + "  [" + s.OTHERSURNAMES + "]"; }

                    string noteKey = target.DETAILNOTES ?? "";
                    if (summaryDict.ContainsKey(noteKey))
                    {
                        summaryDict[noteKey].Add(nStr);
                    }
                    else
                    {
                        summaryDict.Add(noteKey, new List<string>());
                        summaryDict[noteKey].Add(nStr);
                    }
                }
            }

            // Example: targets noted 'Census' for subjects A and B, plus one with a null note for
            // C, give two groups: 'Census' then 'Targeted Subjects: A; B; ', and 'Targeted
            // Subjects: C; ' with no heading, because the empty key prints no note line.
            foreach (KeyValuePair<string, List<string>> kvp in summaryDict)
            {
                if (!string.IsNullOrEmpty(kvp.Key)) { searchParamStr.AppendLine(kvp.Key); }

                searchParamStr.Append("Targeted Subjects: ");
                foreach (string s in kvp.Value)
                {
                    // Empty names are skipped, and every kept name carries a trailing '; ',
                    // including the last one.
                    if (!string.IsNullOrEmpty(s)) { searchParamStr.Append(s + "; "); }
                }
                // Ends the subject line so that the next group's note starts on its own line.
                searchParamStr.AppendLine("");
            }

            return searchParamStr.ToString();
        }

        /// <summary>
        /// Creates and saves one research target per link of the source transfer object whose
        /// subject was new, updated or selected. Each target points at objective extObjectiveID and
        /// the subject's current ID, and the saved targets are returned.
        /// </summary>
        private List<RESEARCHTARGETLINK> SetupResearchTargetForExternalImport(long extObjectiveID,
            TransferObj srcTObj, ResearchImportParameters researchImportParametersw)
        {
            List<RESEARCHTARGETLINK> targetLinkList = new List<RESEARCHTARGETLINK>();
            try
            {
                foreach (TLinkModel link in srcTObj.Links)
                {
                    // The link's LinkID selects the subject transfer; its CurrentID becomes
                    // TARGETID, and the link's TargetDetail becomes the note used for grouping in
                    // SetupSearchParamsStr.
                    TransferObj tObj = _subjectTransfers.XferDict[link.LinkID];
                    //if the linked subject was new or needed an update.
                    if (tObj.IsNew || tObj.NeedsUpdate || tObj.IsSelected) 
                    {
                        RESEARCHTARGETLINK target = new RESEARCHTARGETLINK
                        {
                            RESEARCHTARGETID = null, // to be assigned on Add
                            RESEARCHOBJECTIVEID = extObjectiveID,
                            TARGETID = tObj.CurrentID,
                            TARGETTYPE = 1L,
                            DETAILNOTES = link.TargetDetail
                        };

                        // Each target is saved as soon as it is built and takes the key returned
                        // by the add. If an exception occurs, the targets saved before it remain
                        // in the database and in the returned list.
                        target.RESEARCHTARGETID = _dataService.AddFenvalixEntity(target);
                        targetLinkList.Add(target);
                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage(
                    "An error occurred while setting up Research Target for imported data.",
                    "Contact Fenvalix support.", ex.Message, true, null);
            }

            // The list is empty when no subject qualified or when the first add failed.
            return targetLinkList;
        }


        /// <summary>
        /// Builds and saves one research task under ObjectiveID for a transferred source. Returns
        /// the new task ID, or null when building or saving fails.
        /// </summary>
        private long? SetupResearchTaskForExternalImport(long ObjectiveID,
            TransferObj srcTObj, bool inclRepos, ResearchImportParameters researchImportParameters, 
            string searchParamsStr)
        {
            try
            {
                // Example: if AdditionalID 12 maps to a repository transfer with CurrentID 40,
                // REPOSITORYID becomes 40. With inclRepos false, or no entry for 12, it stays
                // null.
                long? repoID = null;
                /* The repo identified in the external db is only used when repositories
                 * are included and it was transferred; a negative ID is replaced by 0. */
                if (_repositoryTransfers.XferDict.ContainsKey(srcTObj.AdditionalID)
                    & inclRepos)
                {
                    repoID = _repositoryTransfers.XferDict[srcTObj.AdditionalID].CurrentID;
                    if (repoID < 0) { repoID = 0; }
                }

                // A source CurrentID of zero or less leaves SOURCEID null rather than storing a
                // non-positive key.
                long? sourceID = null;
                if (srcTObj.CurrentID > 0) { sourceID = srcTObj.CurrentID; }

                // Title, description and comments come from the import parameter templates, with
                // tokens filled from the source name. All three researcher fields use the current
                // researcher, and both timestamps are UTC.
                RESEARCHTASK task = new RESEARCHTASK
                {
                    TASKID = null,
                    ALTERNATEID = "",
                    TITLE = FillTokens(researchImportParameters.TaskTitle,
                        srcTObj.SourceName),
                    RESEARCHOBJECTIVEID = ObjectiveID,
                    TASKTYPE = 0,
                    SOURCEID = sourceID, //null is okay
                    REPOSITORYID = repoID, //null is okay
                    RESEARCHERID = _dataService.GetCurrentResearcher().RESEARCHERID,
                    STARTDATE = null,
                    COMPLETIONDATE = null,
                    DESCRIPTION = FillTokens(researchImportParameters.TaskDescription,
                        srcTObj.SourceName),
                    RESULTS = "",
                    SEARCHPARAMETERS = (searchParamsStr ?? ""), //pulled from targets only
                    PRIORITY = 0,
                    COMMENTS = FillTokens(researchImportParameters.TaskComment,
                        srcTObj.SourceName),
                    USERRATING = null,
                    STATUSNOTE = "",
                    COMPLETED = 0,
                    HIDDEN = 0,
                    URL = "",
                    CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
                    CREATEDDATE = DateTime.Now.ToUniversalTime(),
                    UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime()
                };

                // Returns the key assigned by the add.
                return _dataService.AddFenvalixEntity(task);
            }

            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                // Recomputes the repository ID for the log, printing 'none' when AdditionalID has
                // no repository transfer, whether or not repositories were included.
                string reposIDStr = _repositoryTransfers.XferDict.ContainsKey(srcTObj.AdditionalID)
                    ? _repositoryTransfers.XferDict[srcTObj.AdditionalID].CurrentID.ToString()
                    : "none";
                LogUtil.Log("Setup Research Task with ObjID " + ObjectiveID + "  SourceID: " +
                            srcTObj.CurrentID + " ReposID: " + reposIDStr, ELogPriority.Error);
                _dialogService.ShowExceptionMessage(
                    "An error occurred while setting up Task record for imported data.",
                    "Contact Fenvalix support.", ex.Message, true, null);
                return null;
            }
        }

        #endregion

        #region Source Import

        /// <summary>
        /// Replaces the field content of source currentID with the rows stored under source extID
        /// in the external database. Returns the ID of the last row added, or null when there is no
        /// external service, no rows, or an error.
        /// </summary>
        private long? XferInSourceContent(long extID, long currentID, bool isNew)
        {
            try
            {
                long? lastID = null;
                if (_fenvalix2DataService != null)
                {
                    var records = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<SOURCEFIELDCONTENT>(extID, "SOURCEID");
                    // When the external source has no rows, nothing is deleted, so an existing
                    // source keeps its current content.
                    if (records != null && records.Count() > 0)
                    {
                        // For a source that already existed, its current rows are removed first,
                        // so the import replaces them instead of adding duplicates.
                        if (!isNew) { _dataService.GetDataAccess().DeleteListByField<SOURCEFIELDCONTENT>(currentID, "SOURCEID"); }

                        //add records to current database
                        foreach (var record in records)
                        {
                            // Clearing FIELDID lets the add assign a new key, and SOURCEID is
                            // repointed from the external source to the current one.
                            record.FIELDID = null;
                            record.SOURCEID = currentID;
                            // Only non-empty values are translated. A lookup value that cannot be
                            // translated becomes an empty string, but the row is still added.
                            if (record.FIELDVALUE != null && !string.IsNullOrEmpty(record.FIELDVALUE))
                            {
                                record.FIELDVALUE = TranslateContentValue(record.FIELDVALUE, record.INFOTYPECODE);
                            }
                            // Rows added before an exception stay in the database, and the current
                            // rows deleted above are not restored.
                            lastID = _dataService.AddFenvalixEntity(record);
                        }
                    }
                }
                return lastID;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage(
                    "An error occurred while transferring Source content records.",
                    "Contact Fenvalix support.", ex.Message, true, null);
                return null;
            }
        }

        #endregion

        #region Document Import

        /// <summary>
        /// Follows the same pattern as XferInSourceContent for document common content keyed by
        /// DOCUMENTID. Current rows are deleted when the document existed and external rows were
        /// found, then each row is added with a new CONTENTID and a translated VALUE.
        /// </summary>
        private long? XferInCommonContent(long extID, long currentID, bool isNew)
        {
            try
            {
                long? lastID = null;
                if (_fenvalix2DataService != null)
                {
                    var records = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<DOCUMENTCOMMONCONTENT>(extID, "DOCUMENTID");
                    if (records != null && records.Count() > 0)
                    {
                        if (!isNew) { _dataService.GetDataAccess().DeleteListByField<DOCUMENTCOMMONCONTENT>(currentID, "DOCUMENTID"); }
                        //add records to current database
                        foreach (var record in records)
                        {
                            record.CONTENTID = null;
                            record.DOCUMENTID = currentID;
                            if (record.VALUE != null && !string.IsNullOrEmpty(record.VALUE))
                            {
                                record.VALUE = TranslateContentValue(record.VALUE, record.INFOTYPECODE);
                            }
                            lastID = _dataService.AddFenvalixEntity(record);
                        }
                    }
                }
                return lastID;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage(
                    "An error occurred while transferring Common Content records.",
                    "Contact Fenvalix support.", ex.Message, true, null);
                return null;
            }
        }

        /// <summary>
        /// Follows the same pattern for detail content keyed by SUBJECTDOCUMENTID, the
        /// subject-to-document link, so both IDs passed in are link IDs rather than document IDs.
        /// </summary>
        private long? XferInDetailContent(long extSubDocLinkID, long currentSubjDocLinkID, bool isNew)
        {
            try
            {
                long? lastID = null;
                if (_fenvalix2DataService != null)
                {
                    var records = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<DOCUMENTDETAILSCONTENT>(extSubDocLinkID, "SUBJECTDOCUMENTID");
                    if (records != null && records.Count() > 0)
                    {
                        if (!isNew)
                        {
                            _dataService.GetDataAccess().DeleteListByField<DOCUMENTDETAILSCONTENT>(currentSubjDocLinkID, "SUBJECTDOCUMENTID");
                        }

                        //add records to current database
                        foreach (var record in records)
                        {
                            record.CONTENTID = null;
                            record.SUBJECTDOCUMENTID = currentSubjDocLinkID;
                            if (record.VALUE != null && !string.IsNullOrEmpty(record.VALUE))
                            {
                                record.VALUE = TranslateContentValue(record.VALUE, record.INFOTYPECODE);
                            }
                            lastID = _dataService.AddFenvalixEntity(record);
                        }
                    }
                }
                return lastID;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage(
                    "An error occurred while transferring Content Detail records.",
                    "Contact Fenvalix support.", ex.Message, true, null);
                return null;
            }
        }

        #endregion

        #region Content Value Translation

        /// <summary>
        /// Returns the value to store in the current database for a content item of type
        /// infoTypeCode. The type is looked up in the current database's INFORMATIONTYPE table.
        /// </summary>
        private string TranslateContentValue(string value, long infoTypeCode)
        {
            /* Translates a content value based on the mapped table name in InfoType.
             * A lookup value is a table key that must be translated to a new key on import */
            INFORMATIONTYPE record = _dataService.GetDataAccess()
                .GetFilteredRecords<INFORMATIONTYPE>(infoTypeCode, "INFOTYPECODE")
                .FirstOrDefault();
            if (record != null)
            {
                EInfoValueType currentValueType = (EInfoValueType)record.VALUETYPE;
                // Only lookup-table values are translated; every other value type is returned
                // unchanged.
                if (currentValueType == EInfoValueType.LookupTable)
                {
                    long test;
                    // A lookup value must parse as a 64-bit integer, such as '42'. A value like
                    // 'abc' or an empty string returns an empty string without any message.
                    if (!Int64.TryParse(value ?? "", out test))
                    {
                        return "";//blocks import, bad content
                    }

                    // -1 marks a failed translation. A null result from any XferIn lookup method
                    // below is folded to -1 by the ?? operator.
                    long fKeyID = -1;
                    long currentTable = record.TABLENAMEID;
                    switch (currentTable)
                    {
                        //each table referenced in value type will be listed here and the appropriate method called,
                        //returning a fkey value to be assigned to the field content added to current database.
                        case 0: //Unused
                            return value;
                        case 1: //ListValues
                            // Convert.ToInt64 cannot fail here, because the same value already
                            // parsed above.
                            fKeyID = XferInListValue(Convert.ToInt64(value), 0, "") ?? -1;
                            break;
                        case 2: //Place Parts
                            fKeyID = XferInPlacePart(
                                Convert.ToInt64(value)) ?? -1;
                            break;
                        case 3: //Roles
                            fKeyID = XferInRole(
                                Convert.ToInt64(value)) ?? -1;
                            break;
                        case 4: //Special Fields
                            return value;
                        case 5: //Event Types
                            fKeyID = XferInEventType(
                                Convert.ToInt64(value)) ?? -1;
                            break;
                        case 6: //DocumentType
                            return value;
                        case 7: //Researcher
                            fKeyID = XferInResearcher(Convert.ToInt64(value)) ?? -1;
                            break;
                        case 8: //REFERENCES only
                            return value;
                        // An unknown table ID shows this message and leaves fKeyID at -1. It
                        // therefore also reaches the index message below and returns an empty
                        // string.
                        default: //bad content
                            _dialogService.ShowErrorMessage(
                                "Invalid lookup table type provided for data content.",
                                "Invalid Lookup Table Type");
                            break;
                    }
                    // Example: value '42' in a Roles field, where XferInRole(42) returns 17,
                    // yields '17'. A result of 0 is still accepted; a null result yields the
                    // message and an empty string.
                    if (fKeyID >= 0)
                    {
                        return fKeyID.ToString();
                    }
                    else
                    {
                        _dialogService.ShowErrorMessage(
                            "Lookup index could not be translated properly.", "Invalid Lookup Index Value");
                        return "";
                    }
                }
                // else not a lookup value
                return value;
            }
            // An infoTypeCode with no INFORMATIONTYPE row returns an empty string after an error
            // message.
            _dialogService.ShowErrorMessage(
                "Information Type Code for content item was invalid.", "Invalid INFOTYPECODE");
            return "";
        }
        #endregion

        #region Group/Family/Event Import

        /// <summary>
        /// GroupDict maps external group IDs to current ones across calls, so a group that has
        /// already been imported is skipped rather than added twice. Unlike the other transfers,
        /// this method does not check whether _fenvalix2DataService is null.
        /// </summary>
        private long? XferInGroups(long extID, long currentID, bool isNew)
        {
            try
            {
                long? groupID = null;
                var records = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<SUBJECTGROUP>(extID, "DOCUMENTID");
                if (records != null && records.Count() > 0)
                {
                    if (!isNew) { _dataService.GetDataAccess().DeleteListByField<SUBJECTGROUP>(currentID, "DOCUMENTID"); }

                    foreach (var record in records)
                    {
                        // A group with no GROUPID is keyed as 0, so once key 0 is in GroupDict,
                        // further groups without an ID are skipped.
                        long extGrpID = record.GROUPID ?? 0L;
                        if (!GroupDict.ContainsKey(extGrpID))
                        {
                            // Group type and researcher IDs are translated to current IDs before
                            // the add. A null or non-positive group type is left as is.
                            if (record.GROUPTYPECODE != null && record.GROUPTYPECODE > 0L)
                            {
                                record.GROUPTYPECODE = XferInGroupType((long)record.GROUPTYPECODE);
                            }

                            if (record.UPDATEDBYID != null)
                            {
                                record.UPDATEDBYID = XferInResearcher((long)record.UPDATEDBYID);
                            }
                            if (record.CREATEDBYID != null)
                            {
                                record.CREATEDBYID = XferInResearcher((long)record.CREATEDBYID);

                            }

                            // Clearing GROUPID lets the add assign a new key, and DOCUMENTID is
                            // repointed to the current document.
                            record.GROUPID = null;
                            record.DOCUMENTID = currentID;

                            groupID = _dataService.AddFenvalixEntity(record);
                            if (groupID.HasValue)
                            {
                                // The external-to-current pair lets later records and later calls
                                // skip this group and resolve references to it.
                                GroupDict.Add(extGrpID, (long)groupID);
                            }


                            if (record.HIGHERGROUPID != null && record.HIGHERGROUPID > 0L)
                            {
                                // The parent is stored as its external ID, keyed by the new
                                // group's ID, rather than written into the record, because the
                                // parent may not have a current ID yet.
                                GroupParentDict.Add((long)groupID, (long)record.HIGHERGROUPID);
                            }

                            if (groupID != null && groupID > 0L)
                            {
                                // Assertions are copied only for a group that received a positive
                                // ID. The external ID finds them and the new ID attaches them.
                                XferInGroupAssertions(extGrpID, (long)groupID, isNew);
                            }
                        }
                    }

                }
                // Returns the ID of the last group added in this call, or null if there were no
                // groups or every group was already in GroupDict.
                return groupID;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage(
                    "An error occurred while transferring Group records.",
                    "Contact Fenvalix support.", ex.Message, true, null);
                return null;
            }
        }

        /// <summary>
        /// Follows the XferInGroups pattern for family groups using FamilyDict and
        /// FamilyParentDict. It has no type code to translate and returns null at once when the
        /// external service is missing.
        /// </summary>
        private long? XferInFamilies(long extID, long currentID, bool isNew)
        {
            try
            {
                long? famGroupID = null;
                if (_fenvalix2DataService != null)
                {
                    var records = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<FAMILYGROUP>(extID, "DOCUMENTID");
                    if (records != null && records.Count() > 0)
                    {
                        if (!isNew) { _dataService.GetDataAccess().DeleteListByField<FAMILYGROUP>(currentID, "DOCUMENTID"); }

                        foreach (var record in records)
                        {
                            // A null FAMILYGROUPID is keyed as 0, and a family already in
                            // FamilyDict is skipped rather than added again.
                            long extFamGrpID = record.FAMILYGROUPID ?? 0L;
                            if (!FamilyDict.ContainsKey(extFamGrpID))
                            {
                                if (record.UPDATEDBYID != null)
                                {
                                    record.UPDATEDBYID = XferInResearcher((long)record.UPDATEDBYID);
                                }
                                if (record.CREATEDBYID != null)
                                {
                                    record.CREATEDBYID = XferInResearcher((long)record.CREATEDBYID);
                                }

                                record.FAMILYGROUPID = null;
                                record.DOCUMENTID = currentID;

                                famGroupID = _dataService.AddFenvalixEntity(record);
                                if (famGroupID != null) { FamilyDict.Add(extFamGrpID, (long)famGroupID); }


                                // HIGHERFAMILYID is kept as the external parent ID in
                                // FamilyParentDict, keyed by the new family ID.
                                if (record.HIGHERFAMILYID != null && record.HIGHERFAMILYID > 0L)
                                {
                                    FamilyParentDict.Add((long)famGroupID, (long)record.HIGHERFAMILYID);
                                }

                                if (famGroupID != null && famGroupID > 0L)
                                {
                                    XferInFamilyAssertions(extFamGrpID, (long)famGroupID, isNew);
                                }
                            }
                        }
                    }
                }
                return famGroupID;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage(
                    "An error occurred while transferring Family records.",
                    "Contact Fenvalix support.", ex.Message, true, null);
                return null;
            }
        }

        /// <summary>
        /// Follows the same pattern for events. Event type and researcher IDs are translated, the
        /// external-to-current pair goes into EventDict and the external parent into
        /// EventParentDict, then the event's assertions are copied.
        /// </summary>
        private long? XferInEvents(long extID, long currentID, bool isNew)
        {
            try
            {
                long? eventID = null;
                if (_fenvalix2DataService != null)
                {
                    var records = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<EVENT>(extID, "DOCUMENTID");
                    if (records != null && records.Count() > 0)
                    {
                        if (!isNew) { _dataService.GetDataAccess().DeleteListByField<EVENT>(currentID, "DOCUMENTID"); }

                        foreach (var record in records)
                        {
                            // A null EVENTID is keyed as 0, and events already in EventDict are
                            // skipped.
                            long extEventID = record.EVENTID ?? 0L;
                            if (!EventDict.ContainsKey(extEventID))
                            {
                                if (record.EVENTTYPECODE != null && record.EVENTTYPECODE > 0L)
                                {
                                    record.EVENTTYPECODE = XferInEventType(
                                        (long)record.EVENTTYPECODE);
                                }

                                if (record.UPDATEDBYID != null)
                                {
                                    record.UPDATEDBYID = XferInResearcher((long)record.UPDATEDBYID);
                                }
                                if (record.CREATEDBYID != null)
                                {
                                    record.CREATEDBYID = XferInResearcher((long)record.CREATEDBYID);
                                }
                                record.EVENTID = null;
                                record.DOCUMENTID = currentID;

                                eventID = _dataService.AddFenvalixEntity(record);
                                if (eventID != null) { EventDict.Add(extEventID, (long)eventID); }


                                //build corrected EventID linkages
                                if (record.HIGHEREVENTID != null && record.HIGHEREVENTID > 0L)
                                {
                                    EventParentDict.Add((long)eventID, (long)record.HIGHEREVENTID);
                                }

                                if (eventID != null && eventID > 0L)
                                {
                                    XferInEventAssertions(extEventID, (long)eventID, isNew);
                                }
                            }
                        }
                    }
                }
                // Returns the last event added in this call, or null when none was added.
                return eventID;
            }

            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage(
                    "An error occurred while transferring Event records.",
                    "Contact Fenvalix support.", ex.Message, true, null);
                return null;
            }
        }

        /// <summary>
        /// Replaces the search result links of task currentTaskID with those stored externally
        /// under task extTaskID. Each linked document is repointed to its current ID through the
        /// document transfers.
        /// </summary>
        private long? XferInSearchResults(long extTaskID, long currentTaskID, bool isNew)
        {
            try
            {
                long? lastID = null;
                if (_fenvalix2DataService != null)
                {
                    var records = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<SEARCHRESULTLINK>(extTaskID, "TASKID");
                    if (records != null && records.Count() > 0)
                    {
                        // Current links are deleted only for an existing task, and only when
                        // external links were found.
                        if (!isNew) { _dataService.GetDataAccess().DeleteListByField<SEARCHRESULTLINK>(currentTaskID, "TASKID"); }

                        foreach (var record in records)
                        {
                            record.SEARCHRESULTID = null;
                            record.TASKID = currentTaskID;

                            // A null or non-positive DocumentID is kept unchanged; a positive one
                            // is mapped from the external document ID to the current one.
                            if (record.DocumentID != null && record.DocumentID > 0L)
                            {
                                //xrefs
                                record.DocumentID = _documentTransfers.GetCurrentID(
                                    (long)record.DocumentID);
                            }

                            lastID = _dataService.AddFenvalixEntity(record);
                        }
                    }
                }
                // Returns the ID of the last link added, or null when none was added or an error
                // occurred.
                return lastID;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage(
                    "An error occurred while transferring Search Result records.",
                    "Contact Fenvalix support.", ex.Message, true, null);
                return null;
            }
        }
        #endregion
        #endregion
    }
}
