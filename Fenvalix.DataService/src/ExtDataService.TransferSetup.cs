/*
 * Sets up and maintains the link records that tie Fenvalix records to IDs in an external file.
 * ResetTransferStructures is the setup path: it resolves the external path and sync file ID, and
 * may drop and recreate the sync file record. It can also ask for advanced options through a
 * message. It then saves any pending link model, loads a fresh ExternalLinkModelVM, clears the
 * transfer dictionaries and builds a FenvalixTransferObjects over each of that model's link lists.
 * UpdateSyncRecord and AlreadyInUseCheck edit and search those same lists for a grid row, and
 * UpdateExternalLinks resolves placeholder IDs for the eAnki and GrampsXml types only.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;
namespace Fenvalix.DataService
{
    /// <summary>
    /// This Service exchanges subject, source, repository, and document hierarchy data between the current Fenvalix structure
    /// and an external genealogy program system or another Fenvalix external data access source (e.g., CSV or XML data file).
    /// </summary>
    public partial class ExtDataService : IExtDataService
    {
        /// <summary>
        /// Rebuilds all link and transfer state for the current external file, so it has to run
        /// before the link methods below use ExternalLinkModelVM or the transfer objects. The steps
        /// run in order: resolve the path, find or drop the sync file record, check the advanced
        /// options, save and reload the link model, create a sync file record if none exists, and
        /// rebuild the dictionaries and transfer objects. Setting ignoreFileChanges skips the whole
        /// options prompt and reset block.
        /// </summary>
        public void ResetTransferStructures(bool isExport, bool isNonFenvalix, object sender = null, bool ignoreFileChanges = false)
        {
            // Falls back to the data access path when no path was set, so the sync file lookup
            // below has a name to search by.
            if (string.IsNullOrEmpty(_externalFilePath) && !string.IsNullOrEmpty(_ExtDBAccess.FilePath))
                _externalFilePath = _ExtDBAccess.FilePath;

            _syncFileID = _dataService.GetDataAccess().LookupSyncFileIDByName(_externalFilePath);
            if (_exportOnlyMode && isExport)
            {
                if (_dataService.GetPrimaryExternalID() == _syncFileID
                    && _ExtDBAccess != null && !_ExtDBAccess.InAppendMode
                    && _syncFileID > 0)  // don't delete existing if this is a save (change) - only delete on A.S.
                {
                    _dataService.DeleteFenvalixEntity<EXTERNALSYNCFILE>(_syncFileID);
                    _syncFileID = -1;
                }
            }

            // Now check if this is a different system's export file, and if so, verify options with user.
            if (GetLastTransferExternalID() != _syncFileID)
            {
                // Runs only when the last transfer was with a different sync file. In that case,
                // for non-Fenvalix files, the alternate ID handling and the UID export flag are
                // reset or confirmed before links load.
                if (isNonFenvalix && !ignoreFileChanges)
                {
                    // The options message is sent only when import or export alternate ID handling
                    // is active and the user option to continue with advanced options is on.
                    // Otherwise the alternate ID handling falls back to UseIDOnly on both sides.
                    if ((GetImportAltID() > 0 || GetExportAltID() > 0) && _configService.GetOptions().ContinueAdvancedOptions)
                    {
                        // Clears the wait cursor while the options message is sent, so any window
                        // raised by its recipients shows the normal pointer. The next line puts
                        // the wait cursor back.
                        Mouse.OverrideCursor = null;
                        Messenger.Default.Send<AdvancedOptionsMessage>(new AdvancedOptionsMessage()
                        {
                            FileInterfaceType = _fileType,
                            ExternalFileID = _syncFileID,
                            Sender = sender
                        });
                        Mouse.OverrideCursor = Cursors.Wait;
                        // Records this file as the last transfer, so a later reset with the same
                        // file skips the prompt.
                        SetLastTransferExternalID(_syncFileID.ToString());
                    }
                    else
                    {
                        // Clearing the last transfer ID means the next reset will again see a
                        // different file and repeat this check.
                        SetLastTransferExternalID("");
                        SetImportAltID(EAltIDHandling.UseIDOnly);
                        SetExportAltID(EAltIDHandling.UseIDOnly);
                    }
                    // Both branches reload the UID export flag from the per-file-type default.
                    _exportUIDs = GetDefaultExportUIDSetting();
                }
            }

            // Saves any pending edits of the current link model before it is replaced on the next
            // line, since those edits are otherwise dropped.
            if (ExternalLinkModelVM != null && ExternalLinkModelVM.IsChanged)
                _dataService.SaveExternalLinkModel(ExternalLinkModelVM);

            ExternalLinkModelVM = new ExternalLinkModelVM(_dataService.GetExternalLinksModel(_syncFileID));
            if (_syncFileID < 0)
            {
                // A new sync file record takes the path and file type, with an empty string
                // standing in for a null path. If the save returns no ID, the record ID stays -1.
                ExternalLinkModelVM.ExternalFile.SYNCFILEPATH = _externalFilePath ?? "";
                ExternalLinkModelVM.ExternalFile.SYNCFILETYPE = (int)_fileType;
                ExternalLinkModelVM.ExternalFile.SYNCFILEID = _dataService.SaveFenvalixLookup<EXTERNALSYNCFILE>(ExternalLinkModelVM.ExternalFile.Model) ?? -1;
                ExternalLinkModelVM.ExternalFile.AcceptChanges();

                // Logs a Linked activity under the file name alone, then sends a message so
                // listeners refresh the external files list.
                _dataService.AddActivity(EActivityAction.Linked, Path.GetFileName(_externalFilePath ?? ""), _fileType);
                Messenger.Default.Send("REFRESH THE EXTERNAL FILES LIST");
            }

            LogUtil.Log("ExtDataService.ResetTransferStructures: Setting up Fenvalix transfer objects", ELogPriority.Information);
            SetupFenvalixXferDicts();                      // if ResetTransferStructures is called twice, need to reset 
            SetupTransferObjects(isExport);
            if (_fileType != EFileInterfaceType.eFenvalixExtFile)
                SetupExternalImportExport();

            // Once the reset completes, nothing is pending until UpdateSyncRecord sets the flag
            // again.
            IsDirty = false;
        }

        /// <summary>
        /// Fenvalix files and plain GEDCOM default to not exporting UIDs, while Anki, RootsMagic and
        /// Gramps XML always export them. Heredis, Family Historian and Family Tree Maker follow
        /// the user options, and any other type gives false.
        /// </summary>
        public bool GetDefaultExportUIDSetting()
        {
            bool toReturn = false;
            switch (_fileType)
            {
                case EFileInterfaceType.eFenvalixExtFile:
                case EFileInterfaceType.eFenvalixPersonalFile:
                case EFileInterfaceType.GEDCOMFile:
                    toReturn = false;
                    break;
                case EFileInterfaceType.eAnki:
                case EFileInterfaceType.RootsMagic:
                case EFileInterfaceType.GrampsXml:
                    toReturn = true;
                    break;
                case EFileInterfaceType.eHeredis:
                    toReturn = _configService.GetOptions().ExportUIDTargets.UntargetedGedcoms;
                    break;
                case EFileInterfaceType.FHist:
                    toReturn = _configService.GetOptions().ExportUIDTargets.FamilyHistorian;
                    break;
                case EFileInterfaceType.FTM:
                    toReturn = _configService.GetOptions().ExportUIDTargets.FamilyTreeMaker;
                    break;
                default:
                    break;
            }
            return toReturn;
        }
        /// <summary>
        /// Adds a link to the ExternalLinkModelVM list for recType through the data service, then
        /// fills in the Fenvalix record ID and the external identifiers. The optional IDs and uid
        /// default to empty strings. The link is only saved if the caller saves it.
        /// </summary>
        public EXTERNALSYNCVM AddNewExtSyncLink(long fenvalixID, ESyncType recType, string syncUniqID, string syncID1, string syncID2 = "", string syncID3 = "", string syncID4 = "", string uid = "")
        {
            EXTERNALSYNCVM esVM = _dataService.AddExternalLinkToList(ExternalLinkModelVM, recType);
            esVM.CLOOZID = fenvalixID;

            esVM.SYNCID1 = syncID1;
            esVM.SYNCID2 = syncID2;
            esVM.SYNCID3 = syncID3;
            esVM.SYNCID4 = syncID4;
            esVM.SYNCUNIQUEID = syncUniqID;
            esVM.UIDLIST = uid;

            return esVM;
        }
        /// <summary>
        /// Replaces every transfer dictionary with a new empty one, so a second reset does not
        /// carry entries over from the previous file. All of them map long to long, except
        /// AltMediaDict, which is keyed by string.
        /// </summary>
        private void SetupFenvalixXferDicts()
        {
            PlacePartDict = new Dictionary<long, long>();
            EventTypeDict = new Dictionary<long, long>();
            RoleDict = new Dictionary<long, long>();
            GroupTypeDict = new Dictionary<long, long>();
            ListValueDict = new Dictionary<long, long>();
            Name1Dict = new Dictionary<long, long>();
            Name2Dict = new Dictionary<long, long>();
            Name3Dict = new Dictionary<long, long>();
            Name4Dict = new Dictionary<long, long>();
            MediaDict = new Dictionary<long, long>();
            ResearcherDict = new Dictionary<long, long>();
            AltMediaDict = new Dictionary<string, long>();

            SrcContentDict = new Dictionary<long, long>();
            CommonContentDict = new Dictionary<long, long>();
            GroupDict = new Dictionary<long, long>();
            GroupParentDict = new Dictionary<long, long>();
            FamilyDict = new Dictionary<long, long>();
            FamilyParentDict = new Dictionary<long, long>();
            EventDict = new Dictionary<long, long>();
            EventParentDict = new Dictionary<long, long>();
            SearchResultDict = new Dictionary<long, long>();
            SubjDocLinkDict = new Dictionary<long, long>();
            DetailContentDict = new Dictionary<long, long>();
            ResearchTargetDict = new Dictionary<long, long>();
            GroupAssertionDict = new Dictionary<long, long>();
            FamilyAssertionDict = new Dictionary<long, long>();
            EventAssertionDict = new Dictionary<long, long>();
            OwnerMediaLinkDict = new Dictionary<long, long>();
            SyncFileDict = new Dictionary<long, long>();
            ExtSyncDict = new Dictionary<long, long>();
        }

        /// <summary>
        /// Builds a transfer object over each of the seven link lists of ExternalLinkModelVM:
        /// subject, source, repository, document, project, objective and task. The subject object
        /// is the only one whose fourth argument can be true, and it is true for every file type
        /// except eFenvalixExtFile.
        /// </summary>
        private void SetupTransferObjects(bool isExport)
        {
            bool success = false;
            try
            {
                // ImportMatched required as parameter to FenvalixTransferObjects because it is needed to determine when
                // two subjects are matched and are to update relationships.  If not, then match what with what?
                _subjectTransfers = new FenvalixTransferObjects(ESyncType.SubjectType, ExternalLinkModelVM.ExternalSubjectLinks, 
                                                    isExport, _fileType != EFileInterfaceType.eFenvalixExtFile, this);

                _sourceTransfers = new FenvalixTransferObjects(ESyncType.SourceType, ExternalLinkModelVM.ExternalSourceLinks, isExport, false, this);
                _repositoryTransfers = new FenvalixTransferObjects(ESyncType.RepositoryType, ExternalLinkModelVM.ExternalRepositoryLinks, isExport, false, this);
                _documentTransfers = new FenvalixTransferObjects(ESyncType.DocumentType, ExternalLinkModelVM.ExternalDocumentLinks, isExport, false, this);

                _projectTransfers = new FenvalixTransferObjects(ESyncType.ProjectType, ExternalLinkModelVM.ExternalProjectLinks, isExport, false, this);
                _objectiveTransfers = new FenvalixTransferObjects(ESyncType.ObjectiveType, ExternalLinkModelVM.ExternalObjectiveLinks, isExport, false, this);
                _taskTransfers = new FenvalixTransferObjects(ESyncType.TaskType, ExternalLinkModelVM.ExternalTaskLinks, isExport, false, this);

                success = true;
            }
            catch (Exception e)
            {
                if (ExternalLinkModelVM != null)
                {
                    _dialogService.ShowWarningMessage("Fenvalix was unable to resynchronize links with this external file." 
                                    + Environment.NewLine + "Links have been cleared.", "Link Issue Warning ");
                    LogUtil.Log("SetupTransferObjects: Links could not be reestablished with external file.  ", ELogPriority.Information);
                    LogUtil.LogException(e);
                }
                else
                {
                    // With no link model there is nothing to clear and retry, so the exception is
                    // shown and thrown to the caller.
                    LogUtil.Log("SetupTransferObjects received null ExternalLinkModelVM collection.", ELogPriority.Information);
                    LogUtil.LogException(e);
                    _dialogService.ShowExceptionMessage("Fenvalix is unable to process links with the external file.", 
                        "Contact Fenvalix support.", e.Message);
                    throw e;
                }
            }

            if (!success)
            {
                // Empties all seven link lists before the transfer objects are rebuilt, which
                // matches the "Links have been cleared" warning. The saved links are not deleted
                // here.
                ExternalLinkModelVM.ExternalSubjectLinks.Clear();
                ExternalLinkModelVM.ExternalSourceLinks.Clear();
                ExternalLinkModelVM.ExternalRepositoryLinks.Clear();
                ExternalLinkModelVM.ExternalDocumentLinks.Clear();
                ExternalLinkModelVM.ExternalProjectLinks.Clear();
                ExternalLinkModelVM.ExternalObjectiveLinks.Clear();
                ExternalLinkModelVM.ExternalTaskLinks.Clear();

                // ImportMatched required as parameter to FenvalixTransferObjects because it is needed to determine when
                // two subjects are matched and are to update relationships.  If not, then match what with what?
                _subjectTransfers = new FenvalixTransferObjects(ESyncType.SubjectType, ExternalLinkModelVM.ExternalSubjectLinks,
                                                    isExport, _fileType != EFileInterfaceType.eFenvalixExtFile, this);

                _sourceTransfers = new FenvalixTransferObjects(ESyncType.SourceType, ExternalLinkModelVM.ExternalSourceLinks, isExport, false, this);
                _repositoryTransfers = new FenvalixTransferObjects(ESyncType.RepositoryType, ExternalLinkModelVM.ExternalRepositoryLinks, isExport, false, this);
                _documentTransfers = new FenvalixTransferObjects(ESyncType.DocumentType, ExternalLinkModelVM.ExternalDocumentLinks, isExport, false, this);

                _projectTransfers = new FenvalixTransferObjects(ESyncType.ProjectType, ExternalLinkModelVM.ExternalProjectLinks, isExport, false, this);
                _objectiveTransfers = new FenvalixTransferObjects(ESyncType.ObjectiveType, ExternalLinkModelVM.ExternalObjectiveLinks, isExport, false, this);
                _taskTransfers = new FenvalixTransferObjects(ESyncType.TaskType, ExternalLinkModelVM.ExternalTaskLinks, isExport, false, this);
            }
        }

        /// <summary>
        /// Selects per-file-type import/export setup after the transfer objects are built.
        /// ResetTransferStructures calls it for every type except eFenvalixExtFile.
        /// </summary>
        private void SetupExternalImportExport()
        {
            switch (_fileType)
            {
                case EFileInterfaceType.RootsMagic:
                    break;
                case EFileInterfaceType.eAnki:
                    break;
                case EFileInterfaceType.GEDCOMFile:
                case EFileInterfaceType.eHeredis:
                    break;
                case EFileInterfaceType.FHist:
                    break;
                case EFileInterfaceType.GrampsXml:
                    break;
                case EFileInterfaceType.FTM:
                    break;
            }
        }
        /// <summary>
        /// Chooses a display name for a source. In title mode it uses the title and falls back to
        /// the label; in any other mode it uses the label and falls back to the title. For example,
        /// in eUseTitle mode with an empty title and the label "Parish Register", the result is
        /// "Parish Register". When both are empty, the result is "[unnamed source]".
        /// </summary>
        private string PickSourceName(string srcTitle, string srcLabel)
        {
            string toReturn;
            if (_configService.GetOptions().SourceTitlingMode == ESourceTitlingMode.eUseTitle)
            {
                toReturn = srcTitle;
                if (string.IsNullOrEmpty(toReturn))
                    toReturn = srcLabel;
            }
            else
            {
                toReturn = srcLabel;
                if (string.IsNullOrEmpty(toReturn))
                    toReturn = srcTitle;
            }
            if (string.IsNullOrEmpty(toReturn))
                toReturn = "[unnamed source]";
            return toReturn;
        }
        #region Common Interface methods

        public IDataService GetCurrentFenvalixDataService() => _dataService;
        public IDataService GetExtFenvalixDataService() => _fenvalix2DataService;

        public IExtDataAccess GetExtOtherDataAccess() => _ExtDBAccess;

        public ExternalLinkModelVM GetExternalLinkModelVM() => ExternalLinkModelVM;

        /// <summary>
        /// Reads the path lazily from the external data access the first time it is empty, and
        /// caches it in _externalFilePath for later calls.
        /// </summary>
        public string GetExternalFilePath()
        {
            if (string.IsNullOrEmpty(_externalFilePath) && _ExtDBAccess != null)
                _externalFilePath = _ExtDBAccess.FilePath;

            return _externalFilePath;
        }

        public EFileInterfaceType GetExternalFileType() => _fileType;
        public bool GetExportOnlyMode() => _exportOnlyMode;

        /// <summary>
        /// Reports whether another link in the same sync file, for the same record type, already
        /// uses this row's SYNCID1. A row with an empty SYNCID1 is never in use. A record type
        /// without a link list also returns false.
        /// </summary>
        public bool AlreadyInUseCheck(ESyncType recType, DTMGridModelVM dTMGridItem)
        {
            if (string.IsNullOrEmpty(dTMGridItem.SYNCID1))
                return false;

            bool inUse = false;
            long? syncID = dTMGridItem.SYNCID;
            string syncID1 = dTMGridItem.SYNCID1;
            string syncUniqID = dTMGridItem.SYNCUNIQUEID;
            long? syncFileID = dTMGridItem.SYNCFILEID;
            ChangeTrackingCollection<EXTERNALSYNCVM> modelCollection;
            switch (recType)
            {
                case ESyncType.SubjectType:
                    modelCollection = ExternalLinkModelVM.ExternalSubjectLinks;
                    break;
                case ESyncType.SourceType:
                    modelCollection = ExternalLinkModelVM.ExternalSourceLinks;
                    break;
                case ESyncType.DocumentType:
                    modelCollection = ExternalLinkModelVM.ExternalDocumentLinks;
                    break;
                case ESyncType.RepositoryType:
                    modelCollection = ExternalLinkModelVM.ExternalRepositoryLinks;
                    break;
                case ESyncType.ProjectType:
                    modelCollection = ExternalLinkModelVM.ExternalProjectLinks;
                    break;
                case ESyncType.ObjectiveType:
                    modelCollection = ExternalLinkModelVM.ExternalObjectiveLinks;
                    break;
                case ESyncType.TaskType:
                    modelCollection = ExternalLinkModelVM.ExternalTaskLinks;
                    break;
                default:
                    return inUse;
            }

            foreach (EXTERNALSYNCVM synclink in modelCollection)
            {
                // The SYNCID comparison excludes the row's own link, so re-saving a row with
                // unchanged IDs does not count as a clash.
                if (synclink.SYNCID1 == syncID1
                        && synclink.SYNCFILEID == syncFileID
                        && synclink.CLOOZRECTYPE == (long)recType
                        && synclink.SYNCID != syncID)
                {
                    inUse = true;
                    break;
                }
            }
            return inUse;
        }

        /// <summary>
        /// Applies a grid row's external IDs to the link for one Fenvalix record. A positive SYNCID
        /// selects an existing link: an empty SYNCID1 removes it, and any other value overwrites
        /// its IDs. Without a matching existing link, a new one is added if SYNCID1 is set. With
        /// immediateSave the change is written through the data service at once. Otherwise it stays
        /// in the change-tracked lists and IsDirty is set.
        /// </summary>
        public void UpdateSyncRecord(long fenvalixID, ESyncType recType, DTMGridModelVM dTMGridItem, bool immediateSave = false)
        {
            long? syncID = dTMGridItem.SYNCID;
            string syncID1 = dTMGridItem.SYNCID1;
            string syncUniqID = dTMGridItem.SYNCUNIQUEID;
            long? syncFileID = dTMGridItem.SYNCFILEID;
            ChangeTrackingCollection<EXTERNALSYNCVM> modelCollection;
            switch (recType)
            {
                case ESyncType.SubjectType:
                        modelCollection = ExternalLinkModelVM.ExternalSubjectLinks;
                        break;
                case ESyncType.SourceType:
                        modelCollection = ExternalLinkModelVM.ExternalSourceLinks;
                        break;
                case ESyncType.DocumentType:
                        modelCollection = ExternalLinkModelVM.ExternalDocumentLinks;
                        break;
                case ESyncType.RepositoryType:
                        modelCollection = ExternalLinkModelVM.ExternalRepositoryLinks;
                        break;
                case ESyncType.ProjectType:
                        modelCollection = ExternalLinkModelVM.ExternalProjectLinks;
                        break;
                case ESyncType.ObjectiveType:
                        modelCollection = ExternalLinkModelVM.ExternalObjectiveLinks;
                        break;
                case ESyncType.TaskType:
                        modelCollection = ExternalLinkModelVM.ExternalTaskLinks;
                        break;
                default:
                    return;
            }

            if (syncID.HasValue && syncID > 0)
            {
                // update the external link record:
                foreach (EXTERNALSYNCVM synclink in modelCollection)
                {
                    if (synclink.SYNCID == syncID)
                    {
                        // An empty SYNCID1 on an existing link means unlink. The link is removed
                        // from its list and from the transfer dictionary so the Fenvalix record can
                        // be linked again as new.
                        if (string.IsNullOrEmpty(syncID1))
                        {
                            // Returning right after this Remove stops the foreach from moving on
                            // over the changed collection.
                            modelCollection.Remove(synclink);
                            // .. check to see if the Fenvalix ID is in the dictionaries that are used to deal with xfer
                            // to remove it so it can be added as a new link.  Dictionaries only exist for subject, source and repository.
                            switch (recType)
                            {
                                case ESyncType.SubjectType:
                                    _subjectTransfers.XferDict.Remove(synclink.CLOOZID);
                                    break;
                                case ESyncType.SourceType:
                                    _sourceTransfers.XferDict.Remove(synclink.CLOOZID);
                                    break;
                                case ESyncType.RepositoryType:
                                    _repositoryTransfers.XferDict.Remove(synclink.CLOOZID);
                                    break;
                            }
                            // With immediateSave, the stored link is deleted directly only when
                            // the collection has not recorded the removal in RemovedItems.
                            if (immediateSave && !modelCollection.RemovedItems.Contains(synclink))
                                _dataService.DeleteExternalLink(synclink.SYNCID);

                            // Resets the grid row to the unlinked state, so a later call with a
                            // new SYNCID1 takes the create path instead of searching for the
                            // removed link.
                            dTMGridItem.SYNCID = 0;
                            dTMGridItem.SYNCUNIQUEID = string.Empty;
                            return;
                        }
                        else
                        {
                            // Null optional IDs from the grid are stored as empty strings, so a
                            // link never holds null in SYNCID2 through SYNCID4 or UIDLIST.
                            synclink.SYNCFILEID = syncFileID;
                            synclink.SYNCUNIQUEID = syncUniqID;
                            synclink.SYNCID1 = syncID1;
                            synclink.SYNCID2 = dTMGridItem.SYNCID2 ?? string.Empty;
                            synclink.SYNCID3 = dTMGridItem.SYNCID3 ?? string.Empty;
                            synclink.SYNCID4 = dTMGridItem.SYNCID4 ?? string.Empty;
                            synclink.UIDLIST = dTMGridItem.UIDLIST ?? string.Empty;
                            if (immediateSave)
                            {
                                _dataService.SaveSyncLink(synclink);
                                // AcceptChanges after the save leaves the link unchanged, so a
                                // later save of the link model does not write it again.
                                synclink.AcceptChanges();
                            }
                            return;
                        }
                    }
                }
                // A SYNCID that is not in the list is logged, and the code then falls through and
                // adds a new link for the same Fenvalix record.
                LogUtil.Log(("External Sync Link was not found in model list    " + syncID.ToString() + "    " + recType.ToString()), ELogPriority.Warning);
            }

            // .. no sync link was found; create a new one ..

            // .. This is a subject that has no specific subject match, but it is part of the external
            // .. file.  It may be a place, event type, etc; hook it in the the external base file match.
            if (recType == ESyncType.SubjectType && !string.IsNullOrEmpty(syncID1))
            {
                // Subject links carry SYNCID2 to SYNCID4 and the UID list from the grid row. The
                // branch below passes only SYNCID1 and the unique ID, so those fields stay empty
                // for other record types.
                EXTERNALSYNCVM esVM = AddNewExtSyncLink(fenvalixID, recType, syncUniqID, syncID1, dTMGridItem.SYNCID2,
                                                    dTMGridItem.SYNCID3, dTMGridItem.SYNCID4, dTMGridItem.UIDLIST);
                if (immediateSave)
                {
                    _dataService.SaveSyncLink(esVM);
                    esVM.AcceptChanges();

                    // Copies the saved link's file ID and SYNCID back into the grid row, so the
                    // next call for this row updates that link instead of adding a duplicate.
                    dTMGridItem.SYNCFILEID = esVM.SYNCFILEID;
                    dTMGridItem.SYNCID = esVM.SYNCID;
                }
            }
            else if (!string.IsNullOrEmpty(syncID1))
            {
                EXTERNALSYNCVM esVM = AddNewExtSyncLink(fenvalixID, recType, syncUniqID, syncID1);
                if (immediateSave)
                {
                    _dataService.SaveSyncLink(esVM);
                    esVM.AcceptChanges();

                    dTMGridItem.SYNCFILEID = esVM.SYNCFILEID;
                    dTMGridItem.SYNCID = esVM.SYNCID;
                }
            }
            // Reached on the create path and also when SYNCID1 was empty and nothing was created.
            // The unlink and update paths return earlier without setting the flag.
            IsDirty = true;
        }

        /// <summary>
        /// Resolves placeholder external IDs in the link lists after a transfer. Only eAnki and
        /// GrampsXml go past the first switch. It loads the external grid data for the selected
        /// record type, then resolves that type's links. For sources, it also resolves repository
        /// links when the rules always include repositories.
        /// </summary>
        public void UpdateExternalLinks(TransferRules rules)
        {
            switch (_fileType)
            {
                case EFileInterfaceType.eFenvalixExtFile:
                case EFileInterfaceType.eFenvalixPersonalFile:
                case EFileInterfaceType.GEDCOMFile:
                case EFileInterfaceType.eHeredis:
                case EFileInterfaceType.FTM:
                case EFileInterfaceType.RootsMagic:
                case EFileInterfaceType.FHist:
                    return;
                case EFileInterfaceType.eAnki:
                case EFileInterfaceType.GrampsXml:
                    break;
                default:
                    return;
            }

            // Do the external subject list here because we need to know more about the read than the external
            // data access will know, i.e. which subject types were included in the scope of subjects:
            GetExtOtherDataAccess().GetDTMGridData(rules.SelectingType, true, false);
            UpdateExternalLinkModel(rules.SelectingType);

            switch (rules.SelectingType)
            {
                case ESyncType.SubjectType:
                    break;
                case ESyncType.SourceType:
                    if (rules.AlwaysIncludeReposForSources)
                        UpdateExternalLinkModel(ESyncType.RepositoryType);
                    break;
                case ESyncType.DocumentType:
                case ESyncType.RepositoryType:
                default:
                    return;
            }
        }

        /// <summary>
        /// Walks the chosen link list from the end toward the start, so removing a link does not
        /// shift the entries still to be visited. Links whose SYNCID1 is "?" are resolved against
        /// the external file by unique ID, UID list or name, depending on the record type.
        /// </summary>
        private void UpdateExternalLinkModel(ESyncType recType)
        {
            ChangeTrackingCollection<EXTERNALSYNCVM> modelCollection;
            switch (recType)
            {
                case ESyncType.SubjectType:
                        modelCollection = ExternalLinkModelVM.ExternalSubjectLinks;
                        break;
                case ESyncType.SourceType:
                        modelCollection = ExternalLinkModelVM.ExternalSourceLinks;
                        break;
                case ESyncType.DocumentType:
                        modelCollection = ExternalLinkModelVM.ExternalDocumentLinks;
                        break;
                case ESyncType.RepositoryType:
                        modelCollection = ExternalLinkModelVM.ExternalRepositoryLinks;
                        break;
                case ESyncType.ProjectType:
                        modelCollection = ExternalLinkModelVM.ExternalProjectLinks;
                        break;
                case ESyncType.ObjectiveType:
                        modelCollection = ExternalLinkModelVM.ExternalObjectiveLinks;
                        break;
                case ESyncType.TaskType:
                        modelCollection = ExternalLinkModelVM.ExternalTaskLinks;
                        break;
                default:
                    return;
            }

            // Populate external link contents for only null ExternalIDs:
            for (int i = modelCollection.Count - 1; i >= 0; i--)
            {
                EXTERNALSYNCVM si = modelCollection[i];
                switch ((ESyncType)si.CLOOZRECTYPE)
                {
                    case ESyncType.SubjectType:
                        if (si.SYNCID1 == "?")
                        {
                            // A subject placeholder is resolved by its unique ID when it has one,
                            // or else by its UID list. If that lookup fails, the link is removed.
                            // A placeholder with neither value is left as "?".
                            CPerson per = new CPerson();
                            if (!string.IsNullOrEmpty(si.SYNCUNIQUEID))
                            {
                                per.UniqueID = si.SYNCUNIQUEID;
                                if (_ExtDBAccess.GetExternalPersonByID(per))
                                {
                                    si.SYNCID1 = per.LinkedID;
                                    // This break leaves the switch, so a found person keeps its
                                    // link and skips the removal.
                                    break;
                                }
                                else
                                    modelCollection.Remove(si);
                            }
                            else if (!string.IsNullOrEmpty(si.UIDLIST))
                            {
                                // A UID list match gives a row number into the external data set's
                                // first table. The person's unique and linked IDs are then read
                                // from that row's UniqueID and LinkedID columns.
                                int rowNo = GetExtOtherDataAccess().UIDDirectory.FindRowNo(si.UIDLIST);
                                if (rowNo >= 0)
                                {
                                    DataRow row = GetExtOtherDataAccess().GetDataSetRow(0, rowNo);
                                    per.UniqueID = row["UniqueID"].ToString();
                                    per.LinkedID = row["LinkedID"].ToString();
                                    si.SYNCID1 = per.LinkedID;
                                    si.SYNCUNIQUEID = per.UniqueID;
                                    break;
                                }
                                else
                                    modelCollection.Remove(si);
                            }
                        }
                        break;
                    case ESyncType.SourceType:
                        if (si.SYNCID1 == "?")
                        {
                            string title = si.NameValue;
                            // Looks up external sources by the link's name. With several matches,
                            // the user is warned and the link stays "?" for manual linking. With
                            // exactly one, its numeric ID is written as a string to both SYNCID1
                            // and SYNCUNIQUEID, so an ID of 42 becomes "42" in each. With no
                            // match, the link is left unchanged.
                            List<long> srcs = _ExtDBAccess.GetExternalSourceIDByName(title);
                            if (srcs.Count > 1)
                            {
                                _dialogService.ShowWarningMessage("Unable to identify determine the external ID for source " + title
                                    + System.Environment.NewLine + "(Multiple sources exist with the same name in the external file.)"
                                    + System.Environment.NewLine + "Identify the desired source and link the ID value manually.", "Multiple Source Matches");
                            }
                            else if (srcs.Count == 1)
                            {
                                si.SYNCID1 =  srcs[0].ToString();
                                si.SYNCUNIQUEID = si.SYNCID1;
                            }
                        }
                        break;
                    case ESyncType.RepositoryType:
                        {
                            if (si.SYNCID1 == "?")
                            {
                                string title = si.NameValue;
                                // Resolves repository placeholders by name in the same way as
                                // sources: several matches give a warning, one match gives the ID
                                // in both fields, and no match leaves the link as it is.
                                List<long> srcs = _ExtDBAccess.GetExternalRepositoryIDByName(title);
                                if (srcs.Count > 1)
                                {
                                    _dialogService.ShowWarningMessage("Unable to identify determine the external ID for repository " + title
                                        + System.Environment.NewLine + "(Multiple repositories exist with the same name in the external file.)"
                                        + System.Environment.NewLine + "Identify the desired repository and link the ID value manually.", "Multiple Repository Matches");
                                }
                                else if (srcs.Count == 1)
                                {
                                    si.SYNCID1 = srcs[0].ToString();
                                    si.SYNCUNIQUEID = si.SYNCID1;
                                }
                            }
                            break;
                         }
                    // Document links and any other record types are left as they are, including
                    // any "?" placeholders.
                    case ESyncType.DocumentType:
                        break;
                    default:
                        break;
                }
            }
        }
        #endregion
    }
}
