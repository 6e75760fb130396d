/*
 * Moves data from an external repository into the current one and decides, record by record,
 * whether an existing local record should be overwritten. Subject media is matched against local
 * media by file path, then an attachment document linked to both the subject and the media is
 * reused or created. External sync records are copied once each and cached in ExtSyncDict.
 * VerifyNeedToUpdate sets NeedsUpdate on each TransferObj from link dates and the current conflict
 * action, and otherwise asks the UI through a messenger round trip whose answer becomes the action
 * for later records. InitDTMConflictAction sets the starting action and clears the abort flag,
 * which otherwise stays set and makes each prompt-path verification throw.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using DOCUMENT = Fenvalix.Models.DOCUMENT;
using EXTERNALSYNC = Fenvalix.DataAccess.EXTERNALSYNC;
using MEDIA = Fenvalix.Models.MEDIA;
using OWNERMEDIALINK = Fenvalix.DataAccess.OWNERMEDIALINK;
using PROJECT = Fenvalix.Models.PROJECT;
using REPOSITORY = Fenvalix.Models.REPOSITORY;
using RESEARCHOBJECTIVE = Fenvalix.Models.RESEARCHOBJECTIVE;
using RESEARCHTASK = Fenvalix.Models.RESEARCHTASK;
using SOURCE = Fenvalix.Models.SOURCE;
using SUBJECT = Fenvalix.Models.SUBJECT;
using SUBJECTDOCUMENTLINK = Fenvalix.DataAccess.SUBJECTDOCUMENTLINK;

namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {
        #region ConstructorAndVars

        /// <summary>
        ///  Important Note on Subject Media, Subject Document and Source Media

        /// Subject Media does not have a link to a document and is linked to the subject through the OWNERMEDIALINK as an owner-media link.  
        /// Subject Documents are place holders for the media in the documents table FILEPATH property and have links to the subject in the SUBJECTDOCUMENTLINK table and the media in the OWNERMEDIALINK table as an attachment-media link.

        /// During synchronization Fenvalix attempts to map the media from one repository to the other based on its media FilePath.
        /// The existence of that media in the target repository is then determined.
        /// If the media is found in the target Fenvalix repository, Fenvalix ensures the attachment document is present and linked to the subject and that the media is linked to it.
        /// If the document is not present, Fenvalix creates and links it. 
        /// If the media is not found, Fenvalix imports it into the target repository as well as its associated attachment document and links the document to the subject and media.
        /// The same holds true for Source media with the exception of a link to a Subject document.
        /// </summary>
        /// <param name="extID"></param>
        /// <param name="currentID"></param>
        private void XferInSubjectMedia(long extID, long currentID)
        {
            // Any exception stops the remaining media of this subject; it is logged and shown to
            // the user and not rethrown, so the caller carries on normally.
            try
            {
                long? MediaId;
                // addedSubjectId is the subject's ID in the current repository; extID is used only
                // to read the external media links.
                long addedSubjectId = currentID;
                // Reads the external media owned directly by the external subject; each one is
                // matched, linked or imported on its own in the loop.
                List<MediaRecModel> Medias = _ExtDBAccess.GetMediaLinks(extID, EMediaOwnerType.SUBJECT).ToList();
                foreach (MediaRecModel selMedia in Medias)
                {
                    string MediaFilePath = selMedia.FilePath;
                    // The media type, taken from the file path, selects the document template:
                    // pictures, audio and video get a template code, while text and any other type
                    // leave DocTemplate at 0.
                    var MediaType = _mediaService.DetermineMediaType(MediaFilePath);
                    long DocTemplate = 0;
                    switch (MediaType) {
                        case EMediaType.Picture:
                            DocTemplate = Constants.PHOTO_TEMPLATE;
                            break;
                        case EMediaType.Audio:
                            DocTemplate = Constants.AUDIO_TEMPLATE;
                            break;
                        case EMediaType.Video:
                            DocTemplate = Constants.VIDEO_TEMPLATE;
                            break;
                        case EMediaType.Text:
                        default:
                            break;
                    };
                    bool LinkedDocExists = false;
                    // With DocTemplate 0 nothing is looked up, imported or linked, so such media
                    // are not transferred at all.
                    if ((DocTemplate > 0))
                    {
                        // find media
                        MEDIA MediaRec = _dataService.GetMediaByPath(MediaFilePath);
                        // existMediaID stays 0 when no local media has the same FilePath, which
                        // sends the media straight to import below.
                        long existMediaID = 0;
                        if (MediaRec != null)
                        {
                            existMediaID = MediaRec.MEDIAID;
                        }

                        // if it DO exist, then there WAS a media with the right path.......
                        if (existMediaID > 0)
                        {
                            // check to see if the media is linked to a Subj Doc in this db
                            List<DocListItemModel> existDocs = _dataService.GetDocumentIDsByTemplateCode(DocTemplate);
                            // Every local document with the same template is checked for an
                            // attachment link to the found media; the first such document that is,
                            // or becomes, linked to the subject satisfies this media.
                            foreach (DocListItemModel selDoc in existDocs)
                            {
                                long existDocId = selDoc.DOCUMENTID;
                                // OMLinks holds the document-owner links between this media and
                                // this document; an empty list means the document is a placeholder
                                // for other media and is passed over.
                                List<MediaOwnerListModel> OMLinks = _dataService.GetOwnerLinksForMedia(existMediaID, existDocId, EMediaOwnerType.DOCUMENT);
                                if (OMLinks.Count > 0)
                                {
                                    // the SubjDoc IS linked to the found media in this db, now check to see if the Subject is linked to the SubjDoc
                                    List<Fenvalix.DataAccess.SUBJECTDOCUMENTLINK> SubjDocLinks = _dataService.GetSubjDocLinkList(addedSubjectId, existDocId);
                                    // When the subject already links to this document nothing is
                                    // written; the loop goes on over the remaining documents
                                    // without changing the outcome.
                                    if (SubjDocLinks.Count > 0)
                                    {
                                        LinkedDocExists = true;
                                    }
                                    else
                                    {
                                        // isDoc and isMedia are linked, but isDoc isn't linked to subject
                                        // make a subjdoclink and LinkedDocExissts = true;
                                        SUBJECTDOCUMENTLINK SubjDoc = new SUBJECTDOCUMENTLINK();
                                        // The new link reuses the existing document, so no second
                                        // document or media copy is created; the name, page, line
                                        // and column fields are left empty.
                                        SubjDoc.ACTUALNAME1 = "";
                                        SubjDoc.ACTUALNAME2 = "";
                                        SubjDoc.ACTUALNAME3 = "";
                                        SubjDoc.ACTUALNAME4 = "";
                                        SubjDoc.PAGE = "";
                                        SubjDoc.LINE = "";
                                        SubjDoc.COLNUMBER = "";  // was not stored before in the data table
                                        SubjDoc.DOCUMENTID = existDocId;
                                        SubjDoc.SUBJECTID = addedSubjectId;
                                        // Audit fields are stamped with the current researcher and
                                        // the current UTC time, the same way as in every record
                                        // created in this method.
                                        SubjDoc.CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                                        SubjDoc.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                                        SubjDoc.CREATEDDATE = DateTime.Now.ToUniversalTime();
                                        SubjDoc.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                                        _dataService.AddFenvalixEntity<SUBJECTDOCUMENTLINK>(SubjDoc);
                                        LinkedDocExists = true;
                                        // break ends the scan, so the subject gets a link to one
                                        // document only, even if other documents of this template
                                        // also attach the same media.
                                        break;
                                    }
                                }
                            }   // end foreach selDoc
                        }
                        // Reached when no local media has this path, or when it exists but no
                        // local document of this template attaches it; in both cases the media is
                        // imported through XferInMedia and a new document plus two link rows are
                        // created.
                        if (!LinkedDocExists)
                        {
                            // didn't find existing media so import it through XferInMedia
                            MediaId = XferInMedia(selMedia.ExternalID, selMedia);
                            // import the media into the new db using the documentID as the owner
                            // finally, add the NEW SubjDoc
                            DOCUMENT SubjDoc = new DOCUMENT();
                            // The document takes its description and subject text from the media's
                            // description and caption, using empty strings instead of null;
                            // PRIMARYMEDIAID is the ID XferInMedia returned, which may be null.
                            SubjDoc.DESCRIPTION = !string.IsNullOrEmpty(selMedia.Description) ? selMedia.Description : "";
                            SubjDoc.SUBJECT = !string.IsNullOrEmpty(selMedia.Caption) ? selMedia.Caption : "";
                            SubjDoc.TEMPLATECODE = DocTemplate;
                            SubjDoc.SORTDATE = "";
                            SubjDoc.REMARKS = "";
                            SubjDoc.USERFIELD1 = "";
                            SubjDoc.USERFIELD2 = "";
                            SubjDoc.PLACESUMMARY = "";
                            SubjDoc.PLACESUMMARYLOCKED = 0;
                            SubjDoc.PLACELATITUDE = "";
                            SubjDoc.PLACELONGITUDE = "";
                            SubjDoc.INFORMANT = "";
                            SubjDoc.RECIPIENT = "";
                            SubjDoc.FILEPATH = "";
                            SubjDoc.CUSTOMCOLUMNS = "";
                            SubjDoc.USERFILEID = "";
                            SubjDoc.URL = "";
                            SubjDoc.PRIMARYMEDIAID = MediaId;
                            SubjDoc.CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                            SubjDoc.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                            SubjDoc.CREATEDDATE = DateTime.Now.ToUniversalTime();
                            SubjDoc.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                            // docId, the key of the new document, has to exist before the two link
                            // rows below, since both of them refer to it.
                            long docId = _dataService.AddFenvalixEntity<DOCUMENT>(SubjDoc);
                            // finally, add the SubjectDocLink, it needs to go into the SUBJECTDOCUMENTLINK table (obscured from the UI as the SubjDoc):
                            SUBJECTDOCUMENTLINK SubjDocRecord = new SUBJECTDOCUMENTLINK();
                            SubjDocRecord.ACTUALNAME1 = "";
                            SubjDocRecord.ACTUALNAME2 = "";
                            SubjDocRecord.ACTUALNAME3 = "";
                            SubjDocRecord.ACTUALNAME4 = "";
                            // The link marks the subject as not principal and ties it to no detail
                            // line.
                            SubjDocRecord.ISPRINCIPALSUBJECT = 0;
                            SubjDocRecord.DETAILLINEID = 0;
                            SubjDocRecord.PAGE = "";
                            SubjDocRecord.LINE = "";
                            SubjDocRecord.COLNUMBER = ""; // was not stored before in the data table
                            SubjDocRecord.DOCUMENTID = docId;
                            SubjDocRecord.SUBJECTID = addedSubjectId;
                            SubjDocRecord.CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                            SubjDocRecord.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                            SubjDocRecord.CREATEDDATE = DateTime.Now.ToUniversalTime();
                            SubjDocRecord.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                            _dataService.AddFenvalixEntity<SUBJECTDOCUMENTLINK>(SubjDocRecord);

                            // finally, create the OwnerMediaLink to connect the media to the SubjDoc (not the Subj)
                            OWNERMEDIALINK MedDocLink = new OWNERMEDIALINK();
                            MedDocLink.LINKID = null; //should auto number;
                            // ATTACHID is the new document's ID, so the media hangs off the
                            // document; the subject reaches the media only through the
                            // SUBJECTDOCUMENTLINK row added above.
                            MedDocLink.ATTACHID = docId;
                            MedDocLink.MEDIAID = MediaId;
                            MedDocLink.SEQUENCENO = 0;
                            MedDocLink.ATTACHTYPE = 1; // 1=media attachment
                            MedDocLink.USEEXTERNALVIEWER = 0;
                            MedDocLink.DESCRIPTION = !string.IsNullOrEmpty(selMedia.Description) ? selMedia.Description : "";
                            MedDocLink.CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                            MedDocLink.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                            MedDocLink.CREATEDDATE = DateTime.Now.ToUniversalTime();
                            MedDocLink.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                            _dataService.AddFenvalixEntity<OWNERMEDIALINK>(MedDocLink);
                        } // end of LinkedDocExists - did not find a doc/media combo
                    } // end of DocTemplate>0 
                } // end of foreach selMedia
                } // end of try
                catch (Exception ex)
                {
                    // Errors end here, logged and reported to the user, rather than propagating to
                    // the caller.
                    LogUtil.LogException(ex);
                    _dialogService.ShowExceptionMessage("An error occurred while transferring Media records.",
                        "Contact Fenvalix support.",
                        ex.Message);
                }
            }

        /// <summary>
        /// Copies one external sync record into the current repository and returns its new local
        /// ID, or null when no Fenvalix 2 service is set, the save gives no ID, or an error occurs.
        /// ExtSyncDict maps the external SYNCID to the local ID, so a record requested twice is
        /// saved once and later calls get the cached ID.
        /// </summary>
        private long? XferInExternalSyncs(long ID)
        {
            long? Ret;
            try
            {
                // Cache hit: the record was transferred already, and returning the stored ID
                // avoids saving a duplicate row.
                if (ExtSyncDict.ContainsKey(ID))
                {
                    Ret = ExtSyncDict[ID];
                    return Ret;
                }

                EXTERNALSYNC Record;
                // Without an external Fenvalix 2 data service there is nothing to look up, and null
                // is returned.
                if (_fenvalix2DataService == null)
                {
                    Ret = null;
                    return Ret;
                }
                Record = _fenvalix2DataService.GetFenvalixEntity<EXTERNALSYNC>(ID);
                // The external key is captured before SYNCID is cleared, because it is the key
                // stored in ExtSyncDict; a null SYNCID is recorded as 0.
                long extID = Record.SYNCID ?? 0;
                EXTERNALSYNC newExt = Record;
                // SYNCID is set to null before saving; the ID in the current repository comes back
                // from SaveFenvalixLookup.
                newExt.SYNCID = null;
                long? lookup = _dataService.SaveFenvalixLookup<EXTERNALSYNC>(Record);
                // Only a save that returns an ID is cached; otherwise null is returned and a later
                // call for the same ID tries again.
                if (lookup.HasValue)
                {
                    ExtSyncDict.Add(extID, lookup.Value);
                }
                Ret = lookup;
            }
            catch (Exception ex)
            {
                // On failure the exception is logged and shown, and null is returned to the
                // caller.
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while transferring External Sync records.",
                    "Contact Fenvalix support.",
                    ex.Message);
                return null;
            }
            return Ret;
        }

        /// <summary>
        /// Replaces {ExternalFileType}, {ExternalFileName} and {SourceName} in a message with the
        /// file type label, the file name part of _externalFilePath and srcName. Null or empty
        /// input yields an empty string, a placeholder whose value is empty stays as written, and
        /// each placeholder is replaced at its first occurrence only. Example: with
        /// _externalFilePath ending in tree.db, "Import from {ExternalFileName}" becomes "Import
        /// from tree.db".
        /// </summary>
        public string FillTokens(string origStr, string srcName = null)
        {
            if (string.IsNullOrEmpty(origStr))
                return "";
            string Ret = origStr;
            string FTypeName = _fileType.GetLabel();
            string fName = "";
            if (!string.IsNullOrEmpty(_externalFilePath))
                fName = Path.GetFileName(_externalFilePath);
            if (!string.IsNullOrEmpty(FTypeName))
                FillToken(ref Ret, "{ExternalFileType}", FTypeName);
            if (!string.IsNullOrEmpty(fName))
                FillToken(ref Ret, "{ExternalFileName}", fName);
            if (!string.IsNullOrEmpty(srcName))
                FillToken(ref Ret, "{SourceName}", srcName);
            return Ret;
        }

        /// <summary>
        /// Replaces the first case-insensitive match of tokenStr in origStr with valueStr and
        /// writes the result back through ref; without a match the string is unchanged. Example: in
        /// "Import from {ExternalFileName}" the token starts at 12 and is 18 characters long, so
        /// sFront is "Import from ", startLng is 30, sBack is empty because the string is 30 long,
        /// and the result is "Import from " plus the value.
        /// </summary>
        private void FillToken(ref string origStr, string tokenStr, string valueStr)
        {
            int rTokenIdx = origStr.ToLower().IndexOf(tokenStr.ToLower());
            string sFront = "";
            string sBack = "";
            if (rTokenIdx >= 0)
            {
                // A token at index 0 leaves sFront empty.
                if (rTokenIdx > 0)
                    sFront = origStr.Substring(0, rTokenIdx);
                // startLng is the first index after the token; when the token ends the string, the
                // Substring length is 0 and sBack stays empty.
                int startLng = rTokenIdx + tokenStr.Length;
                if (origStr.Length > rTokenIdx)
                    sBack = origStr.Substring(startLng, origStr.Length - startLng);
                origStr = sFront + valueStr + sBack;
            }
        }        

        #endregion ConstructorAndVars

        #region ConflictResolution

        /// <summary>
        /// Set from the user's answer in the conflict dialog; VerifyNeedToUpdate throws
        /// AbortDTMException when it is true at the end of its prompt path.
        /// </summary>
        public bool AbortTransfer { get => _AbortTransfer; set => _AbortTransfer = value; }
        /// <summary>
        /// Starts a transfer run with the chosen action and a cleared abort flag; with
        /// OverwriteAll, OverwriteNone or OverwriteNewerOnly, VerifyNeedToUpdate never prompts.
        /// </summary>
        public void InitDTMConflictAction(EConflictAction action)
        {
            _ConflictAction = action;
            _AbortTransfer = false;
        }

        /// <summary>
        /// Asks the UI to resolve conflicts and returns whether to overwrite. The reply arrives
        /// through the callback carried in the message, so theResponse holds the user's choice only
        /// if a recipient invokes it before Send returns; with no reply the defaults of a new
        /// ConflictResponse apply. The chosen action and abort flag are stored in the fields, so
        /// picking OverwriteAll, for example, makes later records skip the prompt.
        /// </summary>
        private bool OnTransferConflict(ObservableCollection<Conflict> conflicts, ESyncType dataType)
        {
            // The cursor override is cleared while the dialog is up and set back to the wait
            // cursor after the reply.
            Mouse.OverrideCursor = null;
            ConflictResponse theResponse = new ConflictResponse();
            Action<ConflictResponse> onConflictReply = r => theResponse = r;
            Messenger.Default.Send(new TransferConflictMessage(onConflictReply) { Conflicts = conflicts, RecordType = dataType });
            _ConflictAction = theResponse.DesiredAction;
            _AbortTransfer = theResponse.AbortTransfer;
            Mouse.OverrideCursor = Cursors.Wait;
            return theResponse.Overwrite;
        }

        /// <summary>
        /// Decides whether one transfer record should overwrite its counterpart by setting
        /// transObj.NeedsUpdate, and in one case IsSelected. The Fenvalix 2 date check runs first,
        /// then the current conflict action decides; only Unset gathers field conflicts and may
        /// prompt the user.
        /// </summary>
        public void VerifyNeedToUpdate(ESyncType transferDataType, TransferObj transObj, long trfrRecID, bool isExport)
        {
            transObj.WasVerified = true;
            DateTime? ExternalDateTime = null;
            // For subject imports the local subject's FSFTID and UIDLIST are copied onto transObj
            // before any decision, so they are set even when the record is then skipped.
            if (transferDataType == ESyncType.Subject && isExport == false)
            {
                SUBJECTVM subj = _dataService.GetSubject(transObj.CurrentID, 0);
                transObj.SubjectFSFTID = subj.FSFTID;
                transObj.SubjectUIDList = subj.UIDLIST;
            }
            if (_fileType == EFileInterfaceType.Fenvalix2)
            {
                // A record is deselected and not updated when its external UPDATEDDATE is earlier
                // than the UPDATEDDATE on its external link. With no link the current UTC time is
                // used instead, so any past external date also deselects it; with no external date
                // this check is skipped.
                ExternalDateTime = GetExternalDate(transferDataType, trfrRecID);
                DateTime? CurrentSyncDateTime = GetCurrentSyncDate(transferDataType, transObj);
                if (ExternalDateTime != null &&
                    System.DateTime.Compare(ExternalDateTime ?? DateTime.Now.ToUniversalTime(), 
                    CurrentSyncDateTime ?? DateTime.Now.ToUniversalTime()) < 0)
                {
                    transObj.IsSelected = false;
                    transObj.NeedsUpdate = false;
                    return;                    
                }
            }

            ObservableCollection<Conflict> conflicts;
            switch (_ConflictAction) {
                case EConflictAction.OverwriteNewerOnly:
                    // For imports the external record wins only when its date is later than the
                    // local UPDATEDDATE. A missing date on either side becomes the current UTC
                    // time, so for non Fenvalix 2 files, which have no external date, the record
                    // is updated whenever the local date lies in the past. Exports are never
                    // updated under this action.
                    if (isExport == false)
                    {
                        //  Get Current Date
                        DateTime? CurrentDateTime = GetCurrentDate(transferDataType, transObj);
                        if (System.DateTime.Compare(ExternalDateTime ?? DateTime.Now.ToUniversalTime(), CurrentDateTime ?? DateTime.Now.ToUniversalTime()) > 0)
                        { 
                            transObj.NeedsUpdate = true;
                            return;
                        }
                        transObj.NeedsUpdate = false;
                        return;
                    }
                    transObj.NeedsUpdate = false;
                    return;
                case EConflictAction.OverwriteAll:
                    transObj.NeedsUpdate = true;
                    return;
                case EConflictAction.OverwriteNone:
                    transObj.NeedsUpdate = false;
                    return;
                case EConflictAction.Unset:
                default:
                    // Unset: a per-type comparison lists the differing fields, and any other sync
                    // type yields an empty list.
                    switch (transferDataType)
                    {
                        case ESyncType.Subject:
                            conflicts = IdentifySubjectConflicts(trfrRecID, transObj.CurrentID, isExport, transObj.IsSelected,null);
                            break;
                        case ESyncType.Source:
                            conflicts = IdentifySourceConflicts(trfrRecID, transObj.CurrentID, isExport, transObj.IsSelected);
                            break;
                        case ESyncType.Document:
                            conflicts = IdentifyInfoRecConflicts(trfrRecID, transObj.CurrentID);
                            break;
                        case ESyncType.Repository:
                            conflicts = IdentifyReposConflicts(trfrRecID, transObj.CurrentID, isExport, transObj.IsSelected);
                            break;
                        case ESyncType.Project:
                            conflicts = IdentifyProjectConflicts(trfrRecID, transObj.CurrentID);
                            break;
                        case ESyncType.Objective:
                            conflicts = IdentifyObjectiveConflicts(trfrRecID, transObj.CurrentID);
                            break;
                        case ESyncType.Task:
                            conflicts = IdentifyTaskConflicts(trfrRecID, transObj.CurrentID);
                            break;
                        default:
                            conflicts = new ObservableCollection<Conflict>();
                            break;
                    }

                    // A prompt is shown only when the first conflict names a field; an empty list
                    // means nothing differs, so no update. A non-empty list whose first entry has
                    // no field name leaves NeedsUpdate as it was.
                    if (conflicts.Count() > 0 && !string.IsNullOrEmpty(conflicts[0].FieldName))
                        transObj.NeedsUpdate = OnTransferConflict(conflicts, transferDataType);
                    else if (conflicts.Count == 0)
                        transObj.NeedsUpdate = false;
                    // The abort flag, possibly just set by the prompt, ends the run by throwing;
                    // it is checked on this path only.
                    if (_AbortTransfer)
                        throw new AbortDTMException();
                    return;
            }
        }
        /// <summary>
        /// Reads the UPDATEDDATE of the external record of the given type through the Fenvalix 2
        /// service, keyed by the external ID; a type not listed also gives null.
        /// </summary>
        private DateTime? GetExternalDate(ESyncType transferDataType, long externalID)
        {
            if (_fileType == EFileInterfaceType.Fenvalix2)
            {
                switch (transferDataType)
                {
                    case ESyncType.Subject:
                        return _fenvalix2DataService.GetFenvalixEntity<SUBJECT>(externalID).UPDATEDDATE;
                    case ESyncType.Source:
                        return _fenvalix2DataService.GetFenvalixEntity<SOURCE>(externalID).UPDATEDDATE;
                    case ESyncType.Document:
                        return _fenvalix2DataService.GetFenvalixEntity<DOCUMENT>(externalID).UPDATEDDATE;
                    case ESyncType.Repository:
                        return _fenvalix2DataService.GetFenvalixEntity<REPOSITORY>(externalID).UPDATEDDATE;
                    case ESyncType.Project:
                        return _fenvalix2DataService.GetFenvalixEntity<PROJECT>(externalID).UPDATEDDATE;
                    case ESyncType.Objective:
                        return _fenvalix2DataService.GetFenvalixEntity<RESEARCHOBJECTIVE>(externalID).UPDATEDDATE;
                    case ESyncType.Task:
                        return _fenvalix2DataService.GetFenvalixEntity<RESEARCHTASK>(externalID).UPDATEDDATE;
                }
            }
            // Non Fenvalix 2 sources have no external date, so the caller falls back to the current
            // time.
            return null;
        }

        /// <summary>
        /// Finds the external link whose CLOOZID equals the record's current ID and returns that
        /// link's UPDATEDDATE; no link, or a type without a link list, gives null, which
        /// VerifyNeedToUpdate replaces with the current time.
        /// </summary>
        private DateTime? GetCurrentSyncDate(ESyncType transferDataType, TransferObj transObj)
        {
            switch (transferDataType)
            {
                case ESyncType.Subject:
                    var link = ExternalLinkModelVM.ExternalSubjectLinks.Where(s => s.CLOOZID == transObj.CurrentID).FirstOrDefault();
                    return link == null ? null : link.UPDATEDDATE;
                case ESyncType.Source:
                    var Slink = ExternalLinkModelVM.ExternalSourceLinks.Where(s => s.CLOOZID == transObj.CurrentID).FirstOrDefault();
                    return Slink == null ? null : Slink.UPDATEDDATE;
                case ESyncType.Document:
                    var Dlink = ExternalLinkModelVM.ExternalDocumentLinks.Where(s => s.CLOOZID == transObj.CurrentID).FirstOrDefault();
                    return Dlink == null ? null : Dlink.UPDATEDDATE;
                case ESyncType.Repository:
                    var Olink = ExternalLinkModelVM.ExternalRepositoryLinks.Where(s => s.CLOOZID == transObj.CurrentID).FirstOrDefault();
                    return Olink == null ? null : Olink.UPDATEDDATE;
                case ESyncType.Project:
                    var Plink = ExternalLinkModelVM.ExternalProjectLinks.Where(s => s.CLOOZID == transObj.CurrentID).FirstOrDefault();
                    return Plink == null ? null : Plink.UPDATEDDATE;
                case ESyncType.Objective:
                    var OOlink = ExternalLinkModelVM.ExternalObjectiveLinks.Where(s => s.CLOOZID == transObj.CurrentID).FirstOrDefault();
                    return OOlink == null ? null : OOlink.UPDATEDDATE;
                case ESyncType.Task:
                    var TLink = ExternalLinkModelVM.ExternalTaskLinks.Where(s => s.CLOOZID == transObj.CurrentID).FirstOrDefault();
                    return TLink == null ? null : TLink.UPDATEDDATE;
            }
            return null;
        }

        /// <summary>
        /// Returns the UPDATEDDATE of the local record for transObj.CurrentID, or null for a type
        /// not listed; only the newer-only comparison uses it.
        /// </summary>
        private DateTime? GetCurrentDate(ESyncType transferDataType, TransferObj transObj)
        {
            switch (transferDataType)
            {
                case ESyncType.Subject:
                    return _dataService.GetFenvalixEntity<SUBJECT>(transObj.CurrentID).UPDATEDDATE;
                case ESyncType.Source:
                    return _dataService.GetFenvalixEntity<SOURCE>(transObj.CurrentID).UPDATEDDATE;
                case ESyncType.Document:
                    return _dataService.GetFenvalixEntity<DOCUMENT>(transObj.CurrentID).UPDATEDDATE;
                case ESyncType.Repository:
                    return _dataService.GetFenvalixEntity<REPOSITORY>(transObj.CurrentID).UPDATEDDATE;
                case ESyncType.Project:
                    return _dataService.GetFenvalixEntity<PROJECT>(transObj.CurrentID).UPDATEDDATE;
                case ESyncType.Objective:
                    return _dataService.GetFenvalixEntity<RESEARCHOBJECTIVE>(transObj.CurrentID).UPDATEDDATE;
                case ESyncType.Task:
                    return _dataService.GetFenvalixEntity<RESEARCHTASK>(transObj.CurrentID).UPDATEDDATE;
            }
            return null;
        }

        /// <summary>
        /// Puts the conflict action back to Unset so the next verification prompts again; the abort
        /// flag is left unchanged.
        /// </summary>
        private void ResetConflictResolution()
        {
            _ConflictAction = EConflictAction.Unset;
        }
        #endregion ConflictResolution

    }
}
