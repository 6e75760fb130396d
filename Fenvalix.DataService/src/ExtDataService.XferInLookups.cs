/*
 * Copies records from a second Fenvalix data source into the local one during an import, and maps
 * each source ID to the ID of its local copy. The two import stages walk the prepared transfer
 * dictionaries, create or update each information record or research task, and then pull in the
 * linked data that the rules and the class-level transfer flags select. The lookup helpers all
 * follow one pattern: check a cache dictionary, otherwise read the source record (or build one
 * from supplied values for non-Fenvalix files), clear its key, save it locally and cache the
 * mapping. The caches are shared across calls, so a source ID requested again later in the import
 * reuses the ID saved the first time. Failures are logged and shown in a dialog, and come back as
 * null, which callers treat as nothing transferred.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Dapper;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using EVENT = Fenvalix.Models.EVENT;
using EVENTTYPELOOKUP = Fenvalix.DataAccess.EVENTTYPELOOKUP;
using FAMILYGROUP = Fenvalix.Models.FAMILYGROUP;
using GROUPTYPELOOKUP = Fenvalix.DataAccess.GROUPTYPELOOKUP;
using LISTVALUELOOKUP = Fenvalix.DataAccess.LISTVALUELOOKUP;
using PLACEPART = Fenvalix.DataAccess.PLACEPART;
using ROLELOOKUP = Fenvalix.DataAccess.ROLELOOKUP;
using SUBJECTGROUP = Fenvalix.Models.SUBJECTGROUP;

namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {

        #region Private Members

        #region InfoRecords

        /// <summary>
        /// Runs the information-record stage of an import and always returns true. Per-record
        /// failures surface only as null IDs from the helpers, and a null ID skips the linked-data
        /// transfers for that record.
        /// </summary>
        private bool DoInformationRecordsImport(TransferRules rules)
        {
            long key;
            TransferObj xferObj;
            long? currentIRID;
 
            // Each entry maps a source record key to its transfer state. Entries that are neither
            // new nor flagged for update keep their current ID and get no further work.
            foreach (KeyValuePair<long, TransferObj> transfer in _documentTransfers.XferDict)
            {
                key = transfer.Key;
                xferObj = transfer.Value;
                currentIRID = xferObj.CurrentID;
                // A null current ID asks XferInInfoRecs to create a record, while the update
                // branch passes CurrentID so the existing local record is targeted. Both branches
                // return the local ID that the linked data attaches to.
                if (xferObj.IsNew)  // means IR was transferred
                {
                    currentIRID = XferInInfoRecs(key, null);
                }
                else if(xferObj.NeedsUpdate) // need to update current IR
                {
                     currentIRID = XferInInfoRecs(key, xferObj.CurrentID);
                }
                // Linked data is copied only when the record itself was created or updated and a
                // positive local ID came back. A null or zero ID leaves nothing to attach to.
                if (xferObj.IsNew || xferObj.NeedsUpdate)
                {
                    if (currentIRID != null && currentIRID > 0)
                    {
                        // The first rule in the set gates subject-document links and
                        // AlwaysIncludeMedia gates media links. Events, families and groups follow
                        // the class-level flags. IsNew is passed on so each helper can tell a
                        // fresh record from an update.
                        if (rules.RuleSet[0].IsChecked)
                            XferInSubjDocLinks(key, currentIRID.GetValueOrDefault(), xferObj.IsNew);
                        if (rules.AlwaysIncludeMedia)
                            XferInOwnerMediaLinks(key, currentIRID.GetValueOrDefault(), xferObj.IsNew, EMediaOwnerType.eInfoRecord);
                        if (_transferEvents)
                            XferInEvents(key, currentIRID.GetValueOrDefault(), xferObj.IsNew);
                        if(_transferFamilies)
                            XferInFamilies(key, currentIRID.GetValueOrDefault(), xferObj.IsNew);
                        if(_transferGroups)
                            XferInGroups(key, currentIRID.GetValueOrDefault(), xferObj.IsNew);
                    }
                }
            }

            // Now must update HigerFamilyID, HigherGroupID and HigherEventID

            foreach (KeyValuePair<long, long> entry in FamilyParentDict)
            {
                // Each key is used as a local family ID. Its higher-family link is set to null on
                // the loaded entity rather than mapped to a transferred parent, and the entry's
                // value is not read.
                long familyID = entry.Key;
                var family = _dataService.GetFenvalixEntity<FAMILYGROUP>(familyID);
                family.HIGHERFAMILYID = null;
                // (PVCS #1558) At least for now, we will not map higherGroup.
 
            }
            foreach (KeyValuePair<long, long> entry in EventParentDict)
            {
                // Events listed in EventParentDict get the same treatment, with their higher-event
                // link set to null.
                long eventID = entry.Key;
                var oEvent = _dataService.GetFenvalixEntity<EVENT>(eventID);
                oEvent.HIGHEREVENTID = null;
                // (PVCS #1558) At least for now, we will not map higherEvent.
            }
            foreach (KeyValuePair<long, long> entry in GroupParentDict)
            {
                // Groups listed in GroupParentDict get the same treatment, with their higher-group
                // link set to null.
                long groupID = entry.Key;
                var group = _dataService.GetFenvalixEntity<SUBJECTGROUP>(groupID);
                group.HIGHERGROUPID = null;
                // (PVCS #1558) At least for now, we will not map higherGroup.
            }                                         
            return true;
        }



        #endregion
        #region Tasks
                                                     
        /// <summary>
        /// Runs the research-task stage and always returns true. Each task marked new is created
        /// and each task marked for update is rewritten. Its search results follow once a positive
        /// local task ID exists.
        /// </summary>
        private bool DoResearchTasksImport()
        {
            foreach (KeyValuePair<long, TransferObj> transfer in _taskTransfers.XferDict)
            {
                var key = transfer.Key;
                TransferObj xferObj = transfer.Value;

                // Starts from the existing local ID, which is kept for entries that need no work.
                long? currentTaskID = xferObj.CurrentID;
                if (xferObj.IsNew)  // means Task was transferred
                {
                    currentTaskID = XferInResearchTasks(key, null);
                }
                else if (xferObj.NeedsUpdate)
                {
                    currentTaskID = XferInResearchTasks(key, xferObj.CurrentID);
                }
                if (currentTaskID != null && currentTaskID > 0 && (xferObj.IsNew || xferObj.NeedsUpdate))
                {
                    // IsNew tells the search-result transfer whether the task was just created or
                    // already existed locally.
                    XferInSearchResults(key, currentTaskID.GetValueOrDefault(), xferObj.IsNew);  // associated search results
                }
            }

            return true;
        }

        #endregion

        #region Name-Og Lookups

        /// <summary>
        /// Maps a source place-part ID to a local one. Without a source service nothing can be
        /// read, so null is returned before the cache is consulted.
        /// </summary>
        private long? XferInPlacePart(long ppID)
        {
            long? result;
            try
            {
                if (_fenvalix2DataService == null)
                {
                    return result = null;
                }
                // A cache hit means the place part was already copied earlier in this import, so
                // its local ID is reused instead of saving it again.
                if (PlacePartDict.ContainsKey(ppID))
                {
                    return result = PlacePartDict[ppID];
                }
                PLACEPART placePart = _fenvalix2DataService.GetFenvalixEntity<PLACEPART>(ppID);
                // The cache key is taken from the record's own ID and captured before that ID is
                // cleared for the save.
                var externalID = placePart.PLACEPARTID.GetValueOrDefault();
                // The source key is cleared before saving. From here on only the ID returned by
                // SaveFenvalixLookup identifies the local copy.
                placePart.PLACEPARTID = null;
                var newID = _dataService.SaveFenvalixLookup(placePart);
                // Only a save that returns an ID is cached, so a failed save is attempted again
                // the next time the same ID is requested.
                if (newID != null)
                    PlacePartDict.Add(externalID, newID.GetValueOrDefault());
                return result = newID;

            }
            catch (Exception ex)
            {
                // The error is logged and shown to the user, then reported to the caller as null.
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while transferring Place Part records.",
                    "Contact Fenvalix support.", ex.Message, true);
                return result = null;
            }
        }

        /// <summary>
        /// Resolves an event type by its code rather than by a row ID. Unlike XferInPlacePart, the
        /// cache is checked before the source service, so codes already cached still resolve
        /// without a source service.
        /// </summary>
        private long? XferInEventType(long ID)
        {
            long? result;
            try
            {
                if (EventTypeDict.ContainsKey(ID))
                {
                    return result = EventTypeDict[ID];
                }
                if (_fenvalix2DataService == null)
                {
                    return result = null;
                }
                // The ID is used as a filter value on EVENTTYPECODE, and the first matching source
                // row is taken.
                EVENTTYPELOOKUP eventType = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<EVENTTYPELOOKUP>(ID, "EVENTTYPECODE").FirstOrDefault();
                // If the source has no event type with that code, null is returned and nothing is
                // cached.
                if (eventType == null)
                {
                    return result = null;
                }
                // The cache is keyed by code. For example, if code 12 is saved locally as 40, the
                // cache maps 12 to 40, and a later call for 12 returns 40 without querying the
                // source.
                var externalID = eventType.EVENTTYPECODE;
                eventType.ID = null;
                var newID = _dataService.SaveFenvalixLookup(eventType);
                if (newID != null)
                    EventTypeDict.Add(externalID, newID.GetValueOrDefault());
                return result = newID;

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while transferring Event Type records.",
                    "Contact Fenvalix support.", ex.Message, true);
                return result = null;
            }
        }

        /// <summary>
        /// Follows the same pattern as XferInEventType, filtering source roles on ROLECODE and
        /// caching each code with its local ID in RoleDict.
        /// </summary>
        private long? XferInRole(long ID)
        {
            long? result;
            try
            {
                if (RoleDict.ContainsKey(ID))
                {
                    return result = RoleDict[ID];
                }
                if (_fenvalix2DataService == null)
                {
                    return result = null;
                }
                // As with event types, the first source role whose ROLECODE matches the ID is the
                // one copied.
                ROLELOOKUP ro = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<ROLELOOKUP>(ID, "ROLECODE").FirstOrDefault();
                if (ro == null)
                {
                    return result = null;
                }
                var externalID = ro.ROLECODE;
                ro.ID = null;
                var newID = _dataService.SaveFenvalixLookup(ro);
                if (newID != null)
                    RoleDict.Add(externalID, newID.GetValueOrDefault());
                return result = newID;

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while transferring Role records.",
                    "Contact Fenvalix support.", ex.Message, true);
                return result = null;
            }
        }

        /// <summary>
        /// Follows the same pattern for group types, matched on GROUPTYPECODE and cached in
        /// GroupTypeDict.
        /// </summary>
        private long? XferInGroupType(long ID)
        {
            long? result;
            try
            {
                if (GroupTypeDict.ContainsKey(ID))
                {
                    return result = GroupTypeDict[ID];
                }
                if (_fenvalix2DataService == null)
                {
                    return result = null;
                }
                // As with event types, the first source group type whose GROUPTYPECODE matches the
                // ID is the one copied.
                GROUPTYPELOOKUP gt = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<GROUPTYPELOOKUP>(ID, "GROUPTYPECODE").FirstOrDefault();
                if (gt == null)
                {
                    return result = null;
                }
                var externalID = gt.GROUPTYPECODE;
                gt.ID = null;
                var newID = _dataService.SaveFenvalixLookup(gt);
                if (newID != null)
                    GroupTypeDict.Add(externalID, newID.GetValueOrDefault());
                return result = newID;

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while transferring Group Type records.",
                    "Contact Fenvalix support.", ex.Message, true);
                return result = null;
            }
        }

        #endregion

        #region Value-Rel Lookups

        /// <summary>
        /// Resolves or creates a list value. Only Fenvalix files with a source service read source
        /// records and use ListValueDict. Every other case builds a new lookup from infotype and
        /// value (defaults 0 and empty) and saves it on each call without consulting the cache.
        /// </summary>
        private long? XferInListValue(long extID, long? infotype = 0, string value = "")
        {
            long? result;
            try
            {
                LISTVALUELOOKUP item;
                if (_fileType == EFileInterfaceType.Fenvalix && _fenvalix2DataService != null)
                {
                    if (ListValueDict.ContainsKey(extID))
                    {
                        return result = ListValueDict[extID];
                    }
                    // The source row is read by extID, and a missing row leads to the null return
                    // below.
                    item = _fenvalix2DataService.GetFenvalixEntity<LISTVALUELOOKUP>(extID);
                }
                else
                    item = new LISTVALUELOOKUP { LISTVALUEID = -1, INFOTYPECODE = infotype, VALUE = value };

                if (item == null)
                {
                    return result = null;
                }
                // For a built item this captures -1, but that value is never cached, because the
                // cache add below also requires a Fenvalix file.
                var externalID = item.LISTVALUEID.GetValueOrDefault();
                item.LISTVALUEID = null;
                var newID = _dataService.SaveFenvalixLookup(item);
                if (_fileType == EFileInterfaceType.Fenvalix && newID != null)
                    ListValueDict.Add(externalID, newID.GetValueOrDefault());
                return result = newID;

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while transferring List Value records.",
                    "Contact Fenvalix support.", ex.Message, true);
                return result = null;
            }
        }

        /// <summary>
        /// Resolves a name in one of four name tables chosen by tableNo. Each case from 1 to 4
        /// follows the list-value pattern with its own lookup type and cache.
        /// </summary>
        private long? XferInName(long extID, int tableNo, string name = "")
        {
            long? result;
            try
            {
                long? newID;
                switch (tableNo)
                {
                    case 1:
                        NAME1LOOKUP name1;
                        // A Fenvalix file with a source service reuses a cached ID or reads the
                        // source row. Otherwise a new entry is built with SUBJECTTYPE 1 and the
                        // supplied text, and it is saved uncached on every call.
                        if (_fileType == EFileInterfaceType.Fenvalix && _fenvalix2DataService != null)
                        {
                            if (Name1Dict.ContainsKey(extID))
                            {
                                return result = Name1Dict[extID];
                            }
                            name1 = _fenvalix2DataService.GetFenvalixEntity<NAME1LOOKUP>(extID);
                            if (name1 == null)
                            {
                                return result = null;
                            }
                        }
                        else
                            name1 = new NAME1LOOKUP { NAMEID = -1, SUBJECTTYPE = 1, NAMETEXT = name };
                        var externalID1 = name1.NAMEID.GetValueOrDefault();
                        name1.NAMEID = null;
                        newID = _dataService.SaveFenvalixLookup(name1);
                        if (_fileType == EFileInterfaceType.Fenvalix && newID != null)
                            Name1Dict.Add(externalID1, newID.GetValueOrDefault());
                        return result = newID;
                    // Cases 2 to 4 differ from case 1 only in the lookup type and the cache
                    // dictionary they use.
                    case 2:
                        NAME2LOOKUP name2;
                        if (_fileType == EFileInterfaceType.Fenvalix && _fenvalix2DataService != null)
                        {
                            if (Name2Dict.ContainsKey(extID))
                            {
                                return result = Name2Dict[extID];
                            }
                            name2 = _fenvalix2DataService.GetFenvalixEntity<NAME2LOOKUP>(extID);
                            if (name2 == null)
                            {
                                return result = null;
                            }
                        }
                        else
                            name2 = new NAME2LOOKUP { NAMEID = -1, SUBJECTTYPE = 1, NAMETEXT = name };
                        var externalID2 = name2.NAMEID.GetValueOrDefault();
                        name2.NAMEID = null;
                        newID = _dataService.SaveFenvalixLookup(name2);
                        if (_fileType == EFileInterfaceType.Fenvalix && newID != null)
                            Name2Dict.Add(externalID2, newID.GetValueOrDefault());
                        return result = newID;
                    case 3:
                        NAME3LOOKUP name3;
                        if (_fileType == EFileInterfaceType.Fenvalix && _fenvalix2DataService != null)
                        {
                            if (Name3Dict.ContainsKey(extID))
                            {
                                return result = Name3Dict[extID];
                            }
                            name3 = _fenvalix2DataService.GetFenvalixEntity<NAME3LOOKUP>(extID);
                            if (name3 == null)
                            {
                                return result = null;
                            }
                        }
                        else
                            name3 = new NAME3LOOKUP { NAMEID = -1, SUBJECTTYPE = 1, NAMETEXT = name };
                        var externalID3 = name3.NAMEID.GetValueOrDefault();
                        name3.NAMEID = null;
                        newID = _dataService.SaveFenvalixLookup(name3);
                        if (_fileType == EFileInterfaceType.Fenvalix && newID != null)
                            Name3Dict.Add(externalID3, newID.GetValueOrDefault());
                        return result = newID;

                    case 4:
                        NAME4LOOKUP name4;
                        if (_fileType == EFileInterfaceType.Fenvalix && _fenvalix2DataService != null)
                        {
                            if (Name4Dict.ContainsKey(extID))
                            {
                                return result = Name4Dict[extID];
                            }
                            name4 = _fenvalix2DataService.GetFenvalixEntity<NAME4LOOKUP>(extID);
                            if (name4 == null)
                            {
                                return result = null;
                            }

                        }
                        else
                            name4 = new NAME4LOOKUP { NAMEID = -1, SUBJECTTYPE = 1, NAMETEXT = name };
                        var externalID4 = name4.NAMEID.GetValueOrDefault();
                        name4.NAMEID = null;
                        newID = _dataService.SaveFenvalixLookup(name4);
                        if (_fileType == EFileInterfaceType.Fenvalix && newID != null)
                            Name4Dict.Add(externalID4, newID.GetValueOrDefault());
                        return result = newID;

                    // Any other table number, for example 5, yields null without touching a table.
                    default:
                        return result = null;
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                // The table number is logged as well, because one handler covers all four tables.
                LogUtil.Log("Exception was with Name table: ", tableNo.ToString(), ELogPriority.Information);
                _dialogService.ShowExceptionMessage("An error occurred while transferring Name records.",
                    "Contact Fenvalix support.", ex.Message, true);
                return result = null;
            }
        }


        /// <summary>
        /// Resolves a media record, either from the source service by ID or from a file described
        /// in mediaRec. Positive IDs are cached by ID and other IDs by file path, so a caller
        /// passing a negative ID must also pass mediaRec.
        /// </summary>
        private long? XferInMedia(long externalID, MediaRecModel mediaRec = null)
        {
            Fenvalix.DataAccess.MEDIA newMedia;
            try
            {
                newMedia = null;
                if (MediaDict.ContainsKey(externalID))
                {
                    return MediaDict[externalID];
                }
                // A negative ID marks media known only by its file path. AltMediaDict maps that
                // path to the local ID saved earlier.
                if (externalID < 0 && AltMediaDict.ContainsKey(mediaRec.FilePath))
                {
                    return AltMediaDict[mediaRec.FilePath];
                }

                if (_fileType == EFileInterfaceType.Fenvalix && _fenvalix2DataService != null)
                {
                    // Media is typically only transferred as part of another object, so not handled
                    newMedia = _fenvalix2DataService.GetFenvalixEntity<Fenvalix.DataAccess.MEDIA>(externalID);
                    // A Fenvalix source supplies the full media row. Its key is cleared so that
                    // only the locally saved ID is used from here on.
                    newMedia.MEDIAID = null;
                }
                else if (mediaRec != null)
                {
                    // Non-Fenvalix files describe media only by path, so the row is assembled
                    // here. The media service supplies the type, both researcher fields use the
                    // current researcher, and timestamps are UTC. An empty filing reference
                    // becomes an empty string, and an empty caption falls back to the file name.
                    newMedia = new Fenvalix.DataAccess.MEDIA
                    {
                        MEDIAID = null,
                        FILEPATH = mediaRec.FilePath,
                        MEDIATYPE = (int)_mediaService.DetermineMediaType(mediaRec.FilePath),
                        CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
                        CREATEDDATE = DateTime.Now.ToUniversalTime(),
                        UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                        MADEBY = "",
                        FILINGREF = (mediaRec.FileRef == null || mediaRec.FileRef == "") ? "" : mediaRec.FileRef,
                        THUMBHEIGHT = 0,
                        THUMBWIDTH = 0,
                        THUMBNAIL = null,
                        TITLE = mediaRec.Caption == null || mediaRec.Caption == ""
                                    ? System.IO.Path.GetFileName(mediaRec.FilePath)
                                    : mediaRec.Caption,
                        TAGS = "",
                        VIEWSETTINGS = ""
                    };

                    var doFitHeight = false;
                    double thumbHeight = 0;
                    double thumbWidth = 0;
                    byte[] imageBytes = null;

                    // The thumbnail bytes and their size come back together. When no bytes are
                    // produced, the zero size and null thumbnail set above remain. Convert.ToInt32
                    // rounds sizes to whole numbers, so 120.5 becomes 120 under banker's rounding.
                    imageBytes = _mediaService.CreateThumbnailBytes(mediaRec.FilePath, (EMediaType)newMedia.MEDIATYPE, 
                        out thumbHeight, out thumbWidth, out doFitHeight);

                    if (imageBytes != null)
                    {
                        newMedia.THUMBNAIL = imageBytes;
                        newMedia.THUMBHEIGHT = Convert.ToInt32(thumbHeight);
                        newMedia.THUMBWIDTH = Convert.ToInt32(thumbWidth);
                    }
                }

                if (newMedia != null)
                {
                    long? newID = null;
                    if (newID == null) // if media was not already saved
                    {
                        Fenvalix.Models.MEDIA oldMedia;
                        // Media already stored locally under the same file path is reused, so
                        // importing the same file twice does not add a second row.
                        oldMedia = _dataService.GetMediaByPath(newMedia.FILEPATH);
                        if (oldMedia != null)
                        {
                            newID = oldMedia.MEDIAID;
                        }
                    }
                    // Only media not found by its path is saved.
                    if (newID == null)
                        newID = _dataService.SaveFenvalixLookup(newMedia);
                    // A positive source ID is cached by ID. Otherwise the mapping is stored by
                    // file path, which requires mediaRec.
                    if (newID != null && externalID > 0)
                        MediaDict.Add(externalID, newID.GetValueOrDefault());
                    else if (newID != null)
                        AltMediaDict.Add(mediaRec.FilePath, newID.GetValueOrDefault());
                    return newID;
                }
                else
                    return null;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while transferring Media records.",
                    "Contact Fenvalix support.", ex.Message, true);
                return null;
            }
        }

        /// <summary>
        /// Maps a source researcher to a local one. For non-Fenvalix files every request is
        /// collapsed onto ID 1, so all of them share one cache entry and one local researcher.
        /// </summary>
        private long? XferInResearcher(long ID)
        {
            long? result;
            Fenvalix.DataAccess.RESEARCHER researcher;
            try
            {
                if (_fileType != EFileInterfaceType.Fenvalix)
                    ID = 1;

                if (ResearcherDict.ContainsKey(ID))
                {
                    return result = ResearcherDict[ID];
                }
 
                if (_fileType == EFileInterfaceType.Fenvalix && _fenvalix2DataService != null)
                {                   
                    // Only a Fenvalix file with a source service reads the source researcher.
                    // Every other path falls through to the current local researcher below.
                    researcher = _fenvalix2DataService.GetFenvalixEntity<Fenvalix.DataAccess.RESEARCHER>(ID);
                }   
                else
                {
                    researcher = null;
                }
                long? newID;
                // With no source researcher, the current local researcher stands in and is cached
                // under the requested ID. If there is no current researcher, null is returned and
                // nothing is cached.
                if (researcher == null)
                {
                    var currResearcher = _dataService.GetCurrentResearcher();
                    newID = currResearcher?.RESEARCHERID;
                    if (currResearcher != null)
                        ResearcherDict.Add(ID, currResearcher.RESEARCHERID);
                }
                else
                {
                   // A source researcher is copied like the other lookups: its key is captured and
                   // cleared, the record is saved, and the returned ID is cached.
                   var externalID = researcher.RESEARCHERID.GetValueOrDefault();
                    researcher.RESEARCHERID = null;
                    newID = _dataService.SaveFenvalixLookup(researcher);
                    if (newID != null)
                        ResearcherDict.Add(externalID, newID.GetValueOrDefault());
                }
                return result = newID;

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while transferring Researcher records.",
                    "Contact Fenvalix support.", ex.Message, true);
                return result = null;
            }
        }
        #endregion
        #endregion
    }
}
