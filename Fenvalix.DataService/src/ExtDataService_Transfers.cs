/*
 * Copies the child records of one transferred parent from an external source into the current
 * database: subject-document links, research target links, group, family and event assertions, and
 * media links. Each method reads the source rows filtered by the external parent ID and clears
 * each row's primary key. It then points the row at the current parent ID, rewrites foreign keys
 * through the transfer maps (_subjectTransfers, _documentTransfers, the Event, Family and Group
 * dictionaries) or the XferIn helpers, and adds the row through _dataService. When isNew is false,
 * existing children are deleted first, except media links, which are matched by media ID and
 * updated in place. Each method catches any exception, logs it, shows a dialog and returns null;
 * otherwise it returns the ID of the last row added.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Fenvalix.Common;
using Fenvalix.DataAccess;

namespace Fenvalix.DataService;

public partial class ExtDataService
{
    #region Subject to InfoRec Link related Functions

    //For documents coming from existing Fenvalix database
    private long? XferInSubjDocLinks(long extDocID, long currentDocID, bool isNew)
    {
        // Holds the ID of the most recently added link; each pass of the loop overwrites it, so
        // the caller gets the last link's new ID, or null when nothing was added or an error
        // occurred.
        long? retval = null;
        IEnumerable<SUBJECTDOCUMENTLINK> transfers;

        try
        {
            // With no external service open there is nothing to read, so the method returns null
            // without touching the current database.
            if (_fenvalix2DataService == null)
                return retval;
            transfers = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<SUBJECTDOCUMENTLINK>(extDocID, "DOCUMENTID");
            // Deletion below only runs when the source has links, so a source document with none
            // leaves the current document's existing links in place.
            if (transfers != null && transfers.Count() > 0)
            {
                // Re-transferring into an existing document replaces its links wholesale: every
                // current link on currentDocID is removed before the copies are added, with no
                // matching or merging.
                if (isNew == false)
                    _dataService.GetDataAccess().DeleteListByField<SUBJECTDOCUMENTLINK>(currentDocID, "DOCUMENTID");
                //Now map over the new objects as we add them
                foreach (SUBJECTDOCUMENTLINK subjDocLink in transfers)
                {
                    long tempRetval;
                    SUBJECT targetSubject;

                    // Keeps the source link ID before it is cleared below; it keys SubjDocLinkDict
                    // and tells XferInDetailContent which source link's detail to copy. A source
                    // link with no ID is recorded as 0.
                    tempRetval = subjDocLink.SUBJECTDOCUMENTID ?? default(long);
                    // Role codes that are null, 0 or negative are kept as they are; only positive
                    // codes, here and in ROLECODE2, are mapped through XferInRole.
                    if (subjDocLink.ROLECODE != null && subjDocLink.ROLECODE > 0)
                    {
                        subjDocLink.ROLECODE = this.XferInRole((long)subjDocLink.ROLECODE);
                    }
                    if (subjDocLink.ROLECODE2 != null && subjDocLink.ROLECODE2 > 0)
                    {
                        subjDocLink.ROLECODE2 = this.XferInRole((long)subjDocLink.ROLECODE2);
                    }
                    if (subjDocLink.SUBJECTID != null && subjDocLink.SUBJECTID > 0)
                    {
                        long tempSubjID = (long)subjDocLink.SUBJECTID;
                        // A non-null result means this source subject already has a current ID
                        // from an earlier transfer and can be used directly.
                        long? xferSubjID = this._subjectTransfers.GetCurrentID((long)subjDocLink.SUBJECTID);
                        //make sure we add records to the Subject table, if not already done
                        if (xferSubjID == null)
                        {
                            // Registers the source subject in _subjectTransfers before
                            // XferInSubject copies it in; the link then takes whatever ID that
                            // call returns.
                            _subjectTransfers.AddObject(tempSubjID, false, "", 0);
                            subjDocLink.SUBJECTID = this.XferInSubject(tempSubjID, null);
                        }
                        else
                            subjDocLink.SUBJECTID = xferSubjID;
                    }
                    // Clearing the key makes AddFenvalixEntity insert a new row instead of reusing
                    // the source ID, and the link is moved onto the current document.
                    subjDocLink.SUBJECTDOCUMENTID = null;
                    subjDocLink.DOCUMENTID = currentDocID;
                    // A link with no subject looks up ID 0. When no subject is found, only a
                    // console message is written, and the link is copied with its names as text.
                    targetSubject = _dataService.GetDataAccess().GetRecord<SUBJECT>(subjDocLink.SUBJECTID.GetValueOrDefault());
                    if (targetSubject == null)
                    {
                        Console.WriteLine("Null Subject");
                    }
                    // Name fields are remapped only for subjects whose SUBJECTTYPE is above 1;
                    // when the subject is missing, the null-conditional yields null, null > 1 is
                    // false, and the block is skipped.
                    if(targetSubject?.SUBJECTTYPE>1)
                    {
                        long? nameHolder1 = null;
                        long? nameHolder2 = null;
                        long? nameHolder3 = null;
                        long? nameHolder4 = null;
                        long? newListNameID = null;
                        long candidateNameID;
                        //Need to check if these names should be transferred, if from a list
                        if (!string.IsNullOrEmpty(subjDocLink.ACTUALNAME1) && Int64.TryParse(subjDocLink.ACTUALNAME1, out candidateNameID))
                        {
                            nameHolder1 = candidateNameID;
                            newListNameID = this.XferInListValue((long)nameHolder1, 0, "");
                            if (newListNameID != null)
                                subjDocLink.ACTUALNAME1 = newListNameID.ToString();
                            else
                                subjDocLink.ACTUALNAME1 = string.Empty;
                        }
                        // SUBJECTTYPE 4 skips the second name and SUBJECTTYPE 8 skips the third,
                        // so those fields keep their source text even when numeric.
                        if (targetSubject.SUBJECTTYPE != 4 && !string.IsNullOrEmpty(subjDocLink.ACTUALNAME2) && Int64.TryParse(subjDocLink.ACTUALNAME2, out candidateNameID))
                        {
                            nameHolder2 = candidateNameID;
                            newListNameID = this.XferInListValue((long)nameHolder2, 0, "");
                            if (newListNameID != null)
                                subjDocLink.ACTUALNAME2 = newListNameID.ToString();
                            else
                                subjDocLink.ACTUALNAME2 = string.Empty;
                        }
                        if (targetSubject.SUBJECTTYPE != 8 && !string.IsNullOrEmpty(subjDocLink.ACTUALNAME3) && Int64.TryParse(subjDocLink.ACTUALNAME3, out candidateNameID))
                        {
                            nameHolder3 = candidateNameID;
                            newListNameID = this.XferInListValue((long)nameHolder3, 0, "");
                            if (newListNameID != null)
                                subjDocLink.ACTUALNAME3 = newListNameID.ToString();
                            else
                                subjDocLink.ACTUALNAME3 = string.Empty;
                        }
                        // The fourth name is remapped for every subject type above 1, like the
                        // first.
                        if (!string.IsNullOrEmpty(subjDocLink.ACTUALNAME4) && Int64.TryParse(subjDocLink.ACTUALNAME4, out candidateNameID))
                        {
                            nameHolder4 = candidateNameID;
                            newListNameID = this.XferInListValue((long)nameHolder4, 0, "");
                            if (newListNameID != null)
                                subjDocLink.ACTUALNAME4 = newListNameID.ToString();
                            else
                                subjDocLink.ACTUALNAME4 = string.Empty;
                        }

                    }

                    // Only a positive new ID triggers copying of the link's detail content, with
                    // tempRetval identifying the source link whose content is read.
                    retval = _dataService.AddFenvalixEntity<SUBJECTDOCUMENTLINK>(subjDocLink);
                    if (retval != null && retval > 0)
                        XferInDetailContent(tempRetval, (long)retval, isNew);
                    // Records the source-to-current link ID pair; Dictionary.Add throws
                    // ArgumentException if that source ID was already recorded, which sends
                    // control to the catch block.
                    if (retval != null)
                        SubjDocLinkDict.Add(tempRetval, (long)retval);
                }
            }
        }
        catch (Exception ex)
        {
            // A failure stops the loop where it is: links added before it stay in the current
            // database, and the method returns null.
            LogUtil.LogException(ex);
            _dialogService.ShowExceptionMessage("An error occurred while transferring Subject-InfoRec Link records.", "Contact Fenvalix support.", ex.Message, true, null);
            retval = null;
        }
        return retval;
    }

    #endregion Subject to InfoRec Link related Functions

    #region Research Objectives Related Functions



    //for research objectives and link records - assumes dictionaries are filled.
    private long? XferInResearchTargets(long extObjectiveID, long currentObjectiveID, bool isNew)
    {
        long? retval = null;
        IEnumerable<RESEARCHTARGETLINK> transfers;

        try
        {
            if (_fenvalix2DataService == null)
                return retval;
            transfers = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<RESEARCHTARGETLINK>(extObjectiveID, "RESEARCHOBJECTIVEID");
            // As with document links, current targets are deleted only when the source objective
            // has at least one target.
            if (transfers != null && transfers.Count() > 0)
            {
                if (isNew == false)
                    _dataService.GetDataAccess().DeleteListByField<RESEARCHTARGETLINK>(currentObjectiveID, "RESEARCHOBJECTIVEID");
                //Now map over the new objects as we add them
                foreach (RESEARCHTARGETLINK resLink in transfers)
                {
                    long tempRetval;

                    tempRetval = resLink.RESEARCHTARGETID ?? default(long);
                    resLink.RESEARCHTARGETID = null;
                    resLink.RESEARCHOBJECTIVEID = currentObjectiveID;
                    // Only a positive TARGETID is remapped, and the map used depends on
                    // TARGETTYPE: subject-like types go through _subjectTransfers, while events,
                    // families and objectives are read from dictionaries.
                    if (resLink.TARGETID != null && resLink.TARGETID > 0)
                    {
                        //Get ID for type and fix it up.
                        switch ((EResearchTargetType)resLink.TARGETTYPE)
                        {
                            case EResearchTargetType.Person:
                            case EResearchTargetType.Organization:
                            case EResearchTargetType.Account:
                            case EResearchTargetType.Address:
                                // Person, Organization, Account and Address targets share the
                                // subject ID map; GetCurrentID's result is stored as returned, and
                                // it can be null.
                                resLink.TARGETID = this._subjectTransfers.GetCurrentID((long)resLink.TARGETID);
                                break;
                            case EResearchTargetType.Event:
                                // The dictionary indexer needs the source ID to have been
                                // transferred already; an absent key throws KeyNotFoundException,
                                // and the catch block ends the transfer.
                                resLink.TARGETID = EventDict[(long)resLink.TARGETID];
                                break;
                            case EResearchTargetType.Family:
                                resLink.TARGETID = FamilyDict[(long)resLink.TARGETID];
                                break;
                            case EResearchTargetType.Objective:
                                // Objective targets are looked up in GroupDict rather than a
                                // dictionary of their own.
                                resLink.TARGETID = GroupDict[(long)resLink.TARGETID];
                                break;
                        }
                    }
                    // Detail notes are not carried over; each copied target link is saved with
                    // empty notes.
                    resLink.DETAILNOTES = "";
                    retval = _dataService.AddFenvalixEntity<RESEARCHTARGETLINK>(resLink);
                }
            }
        }
        catch (Exception ex)
        {
            LogUtil.LogException(ex);
            _dialogService.ShowExceptionMessage("An error occurred while transferring Research Target records.", "Contact Fenvalix support.", ex.Message, true, null);
            retval = null;
        }
        return retval;
    }
    #endregion Research Objectives Related Functions

    #region Assertion Related Functions


    /// <summary>
    /// Copies the assertions of one source group onto the current group, replacing existing ones
    /// when isNew is false and the source has any. Document and subject IDs go through the transfer
    /// maps, and group type and role codes through their XferIn helpers. Returns the last new
    /// assertion ID, or null.
    /// </summary>
    private long? XferInGroupAssertions(long extGroupID, long currentGroupID, bool isNew)
    {
        long? retval = null;
        IEnumerable<SUBJECTGROUPASSERTION> transfers;

        try
        {
            if (_fenvalix2DataService == null)
                return retval;
            transfers = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<SUBJECTGROUPASSERTION>(extGroupID, "GROUPID");
            if (transfers != null && transfers.Count() > 0)
            {
                if (isNew == false)
                    _dataService.GetDataAccess().DeleteListByField<SUBJECTGROUPASSERTION>(currentGroupID, "GROUPID");
                //Now map over the new objects as we add them
                foreach (SUBJECTGROUPASSERTION groupAss in transfers)
                {
                    long tempRetval;

                    tempRetval = groupAss.ASSERTIONID ?? default(long);
                    groupAss.ASSERTIONID = null;
                    groupAss.GROUPID = currentGroupID;
                    // Positive document and subject IDs are replaced by their current IDs from the
                    // transfer maps; null or non-positive values are left unchanged.
                    if (groupAss.DOCUMENTID != null && groupAss.DOCUMENTID > 0)
                        groupAss.DOCUMENTID = _documentTransfers.GetCurrentID((long)groupAss.DOCUMENTID);
                    if (groupAss.SUBJECTID != null && groupAss.SUBJECTID > 0)
                        groupAss.SUBJECTID = _subjectTransfers.GetCurrentID((long)groupAss.SUBJECTID);
                    // Group type codes are handled like roles: only positive codes go through
                    // XferInGroupType.
                    if(groupAss.GROUPTYPECODE != null && groupAss.GROUPTYPECODE > 0)
                    {
                        groupAss.GROUPTYPECODE = this.XferInGroupType((long)groupAss.GROUPTYPECODE);
                    }
                    if (groupAss.ROLECODE != null && groupAss.ROLECODE > 0)
                    {
                        groupAss.ROLECODE = this.XferInRole((long)groupAss.ROLECODE);
                    }
                    retval = _dataService.AddFenvalixEntity<SUBJECTGROUPASSERTION>(groupAss);
                }
            }
        }
        catch (Exception ex)
        {
            LogUtil.LogException(ex);
            _dialogService.ShowExceptionMessage("An error occurred while transferring Group Assertion records.", "Contact Fenvalix support.", ex.Message, true, null);
            retval = null;
        }
        return retval;
    }

    /// <summary>
    /// Follows the group-assertion steps keyed on FAMILYGROUPID, but remaps only document and
    /// subject IDs; no role or type codes are translated.
    /// </summary>
    private long? XferInFamilyAssertions(long extFamilyID, long currentFamilyID, bool isNew)
    {
        long? retval = null;
        IEnumerable<FAMILYASSERTION> transfers;

        try
        {
            if (_fenvalix2DataService == null)
                return retval;
            transfers = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<FAMILYASSERTION>(extFamilyID, "FAMILYGROUPID");
            if (transfers != null && transfers.Count() > 0)
            {
                if (isNew == false)
                    _dataService.GetDataAccess().DeleteListByField<FAMILYASSERTION>(currentFamilyID, "FAMILYGROUPID");
                //Now map over the new objects as we add them
                foreach (FAMILYASSERTION famAss in transfers)
                {
                    long tempRetval;

                    tempRetval = famAss.ASSERTIONID ?? default(long);
                    famAss.ASSERTIONID = null;
                    famAss.FAMILYGROUPID = currentFamilyID;
                    if (famAss.DOCUMENTID != null && famAss.DOCUMENTID > 0)
                        famAss.DOCUMENTID = _documentTransfers.GetCurrentID((long)famAss.DOCUMENTID);
                    if (famAss.SUBJECTID != null && famAss.SUBJECTID > 0)
                        famAss.SUBJECTID = _subjectTransfers.GetCurrentID((long)famAss.SUBJECTID);
                    retval = _dataService.AddFenvalixEntity<FAMILYASSERTION>(famAss);
                }
            }
        }
        catch (Exception ex)
        {
            LogUtil.LogException(ex);
            _dialogService.ShowExceptionMessage("An error occurred while transferring Family Assertion records.", "Contact Fenvalix support.", ex.Message, true, null);
            retval = null;
        }
        return retval;
    }

    /// <summary>
    /// Same pattern keyed on EVENTID, remapping document and subject IDs and, when positive, the
    /// role code.
    /// </summary>
    private long? XferInEventAssertions(long extEventID, long currentEventID, bool isNew)
    {
        long? retval = null;
        IEnumerable<EVENTASSERTION> transfers;

        try
        {
            if (_fenvalix2DataService == null)
                return retval;
            transfers = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<EVENTASSERTION>(extEventID, "EVENTID");
            if (transfers != null && transfers.Count() > 0)
            {
                if (isNew == false)
                    _dataService.GetDataAccess().DeleteListByField<EVENTASSERTION>(currentEventID, "EVENTID");
                //Now map over the new objects as we add them
                foreach (EVENTASSERTION evtAss in transfers)
                {
                    long tempRetval;

                    tempRetval = evtAss.ASSERTIONID ?? default(long);
                    evtAss.ASSERTIONID = null;
                    evtAss.EVENTID = currentEventID;
                    if (evtAss.DOCUMENTID != null && evtAss.DOCUMENTID > 0)
                        evtAss.DOCUMENTID = _documentTransfers.GetCurrentID((long)evtAss.DOCUMENTID);
                    if (evtAss.SUBJECTID != null && evtAss.SUBJECTID > 0)
                        evtAss.SUBJECTID = _subjectTransfers.GetCurrentID((long)evtAss.SUBJECTID);
                    if (evtAss.ROLECODE != null && evtAss.ROLECODE > 0)
                    {
                        evtAss.ROLECODE = this.XferInRole((long)evtAss.ROLECODE);
                    }

                    retval = _dataService.AddFenvalixEntity<EVENTASSERTION>(evtAss);
                }
            }
        }
        catch (Exception ex)
        {
            LogUtil.LogException(ex);
            _dialogService.ShowExceptionMessage("An error occurred while transferring Event Assertion records.", "Contact Fenvalix support.", ex.Message, true, null);
            retval = null;
        }
        return retval;

    }

    #endregion Assertion Related Functions

    //Media - shared table
    private long? XferInOwnerMediaLinks(long extID, long currentID, bool isNew, EMediaOwnerType attachType)
    {
        // Holds the ID from the last add; an update through UpdateFenvalixEntity does not change
        // it, so a run that only updates existing links returns null.
        long? retval = null;

        try
        {
            // Only a Fenvalix-format source with an open external service takes this branch; every
            // other case reads from _ExtDBAccess.
            if (_fileType == EFileInterfaceType.Fenvalix && _fenvalix2DataService != null)
            {
                IEnumerable<OWNERMEDIALINK> transfers;
                // Source links are filtered by both owner ID and owner type, because
                // OWNERMEDIALINK holds links for every owner kind.
                transfers = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<OWNERMEDIALINK>(extID, "ATTACHID", (long)attachType, "ATTACHTYPE");
                if (transfers != null && transfers.Count() > 0)
                {
                    // Sequence numbers restart at 0 for each owner and follow the source's
                    // enumeration order, so three source links get 0, 1 and 2 before any match
                    // replaces them.
                    long seqNo = 0;
                    foreach (OWNERMEDIALINK medLink in transfers)
                    {
                        medLink.LINKID = null;
                        medLink.ATTACHID = currentID;
                        medLink.SEQUENCENO = seqNo;
                        seqNo++;

                        // Positive media IDs are transferred through XferInMedia with no record
                        // model; creator and updater researcher IDs are mapped whenever present.
                        if (medLink.MEDIAID != null && medLink.MEDIAID > 0)
                            medLink.MEDIAID = XferInMedia((long)medLink.MEDIAID, null);
                        if (medLink.UPDATEDBYID != null)
                            medLink.UPDATEDBYID = this.XferInResearcher((long)medLink.UPDATEDBYID);
                        if (medLink.CREATEDBYID != null)
                            medLink.CREATEDBYID = this.XferInResearcher((long)medLink.CREATEDBYID);
                        //if existing records, and they are the same, update them instead of adding
                        if (isNew == false)
                        {
                            // The current links are re-read for every source link, so a link added
                            // in an earlier pass can be matched by a later source link with the
                            // same media ID.
                            IEnumerable<OWNERMEDIALINK> currentRecs = _dataService.GetDataAccess().GetFilteredRecords<OWNERMEDIALINK>(currentID, "ATTACHID", (long)attachType, "ATTACHTYPE");
                            bool doUpdate = false;
                            foreach (OWNERMEDIALINK aLink in currentRecs)
                            {
                                // A match needs the same media ID and owner type; the first match
                                // wins, and its LINKID makes the update overwrite that row.
                                if (aLink.MEDIAID == medLink.MEDIAID && aLink.ATTACHTYPE == medLink.ATTACHTYPE)
                                {
                                    //Found it, set linkID and sequenceNo
                                    medLink.LINKID = aLink.LINKID;
                                    // A matched link keeps its existing position, so re-importing
                                    // does not reorder media the user already arranged. In the
                                    // non-Fenvalix branch below the position is not kept, and the new
                                    // sequence number is written over it.
                                    medLink.SEQUENCENO = aLink.SEQUENCENO;
                                    doUpdate = true;
                                    break;
                                }
                            }
                            if (doUpdate)
                            {
                                // Nothing is deleted in this method: current links with no
                                // counterpart in the source stay in place, unlike the other
                                // transfers here.
                                _dataService.UpdateFenvalixEntity<OWNERMEDIALINK>(medLink);
                            }
                            else
                            {
                                retval = _dataService.AddFenvalixEntity<OWNERMEDIALINK>(medLink);
                            }
                        }
                        else
                            retval = _dataService.AddFenvalixEntity<OWNERMEDIALINK>(medLink);
                    }
                }
            }
            else  //We don't support updating an existing database unless it's the original format.
            {
                IEnumerable<MediaRecModel> transfers;
                // Non-Fenvalix sources come through _ExtDBAccess as MediaRecModel objects, which
                // carry a file path and description instead of database rows.
                transfers = _ExtDBAccess.GetMediaLinks(extID, attachType);

                long seqNo = 0;
                foreach (MediaRecModel medRec in transfers)
                {
                    // Any record with ExternalID 0 or more passes; a negative ExternalID passes
                    // only when its FilePath is not yet a key in AltMediaDict. A skipped record
                    // takes no sequence number, so the next one reuses it.
                    if (medRec.ExternalID >= 0 || AltMediaDict.ContainsKey(medRec.FilePath) == false)  //skip it if ExtID is -1 and there's already a matching file
                    {
                        OWNERMEDIALINK medLink = new OWNERMEDIALINK();
                        medLink.LINKID = null;
                        medLink.ATTACHID = currentID;
                        // XferInMedia gets the whole record here, since there is no source media
                        // row to read by ID.
                        medLink.MEDIAID = XferInMedia(medRec.ExternalID, medRec);
                        medLink.SEQUENCENO = seqNo;
                        medLink.ATTACHTYPE = (long)attachType;
                        // A null or empty description is stored as an empty string.
                        medLink.DESCRIPTION = string.IsNullOrEmpty(medRec.Description) ? "" : medRec.Description;
                        // Imported non-Fenvalix media has no author data, so the current researcher
                        // and the current UTC time are recorded as creator and last updater.
                        medLink.CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                        medLink.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                        medLink.CREATEDDATE = DateTime.Now.ToUniversalTime();
                        medLink.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                        seqNo++;

                        //if existing records, and they are the same, update them instead of adding
                        if (isNew == false)
                        {
                            // Matching works as in the Fenvalix branch, comparing media ID and
                            // owner type against links re-read on each pass.
                            IEnumerable<OWNERMEDIALINK> currentRecs = _dataService.GetDataAccess().GetFilteredRecords<OWNERMEDIALINK>(currentID, "ATTACHID", (long)attachType, "ATTACHTYPE");
                            bool doUpdate = false;
                            foreach (OWNERMEDIALINK aLink in currentRecs)
                            {
                                if (aLink.MEDIAID == medLink.MEDIAID && aLink.ATTACHTYPE == medLink.ATTACHTYPE)
                                {
                                    //Found it, set linkID
                                    medLink.LINKID = aLink.LINKID;
                                    doUpdate = true;
                                    break;
                                }
                            }
                            if (doUpdate)
                            {
                                _dataService.UpdateFenvalixEntity<OWNERMEDIALINK>(medLink);
                            }
                            else
                            {
                                retval = _dataService.AddFenvalixEntity<OWNERMEDIALINK>(medLink);
                            }
                        }
                        else
                            retval = _dataService.AddFenvalixEntity<OWNERMEDIALINK>(medLink);
                    }
                }
            }
        }
        catch (Exception ex)
        {
            // Links written before a failure remain in the current database; the error is logged
            // and shown, and the method returns null.
            LogUtil.LogException(ex);
            _dialogService.ShowExceptionMessage("An error occurred while transferring Media Link records.", "Contact Fenvalix support.", ex.Message, true, null);
            retval = null;
        }
        return retval;
	}
}
