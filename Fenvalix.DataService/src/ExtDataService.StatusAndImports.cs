/*
 * Reconciles stored sync links between Fenvalix grid rows and records in an external file, and
 * runs the per-entity loops of an import. RecheckSyncLinks reads the grid rows for one record type
 * and checks each stored link against what the external access layer returns now. It writes
 * corrected or cleared links back through UpdateSyncRecord. The Do...Import methods each walk a
 * transfer dictionary, call the matching XferIn method for new or changed entries, and in some
 * cases report progress through SendStatusMessage. Messenger handlers build up warning and error
 * counts, a restoration flag and a final status text, which the getters expose; Cleanup
 * unregisters those handlers and closes both data sources.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;

namespace Fenvalix.DataService {
    public partial class ExtDataService : IExtDataService {

        /// <summary>
        /// Returns true when at least one sync row was rewritten. In SYNCID1, "?" marks a row whose
        /// external ID has not been resolved yet. Record types other than Subject, Source and
        /// Repository match no case, so nothing is checked and false is returned.
        /// </summary>
        public bool RecheckSyncLinks(ESyncType rootRecordType) {
            // Set to true by every branch that calls UpdateSyncRecord. It stays false when all
            // links already agree or cannot be resolved.
            bool xfersMade = false;

            // With no external link model there is no SYNCFILEID to query rows for, so the method
            // reports that nothing changed.
            if (GetExternalLinkModelVM() == null) {
                return xfersMade;
            }
            // The rows are scoped to the linked external file's SYNCFILEID and to this instance's
            // file type. They are changed in place, and each one is then saved through
            // UpdateSyncRecord.
            ChangeTrackingCollection<DTMGridModelVM> extRecs = GetCurrentFenvalixDataService().GetDTMGridSync(rootRecordType, GetExternalLinkModelVM().ExternalFile.SYNCFILEID, this._fileType);
                switch (rootRecordType) {
                    case ESyncType.Subject: {
                            // Subject rows take one of two paths. Rows that have a unique ID are
                            // checked again against the external person. Rows with no unique ID,
                            // "?" in SYNCID1 and a UIDLIST are resolved through the UID directory.
                            foreach (DTMGridModelVM rec in extRecs) {

                                if (!string.IsNullOrEmpty(rec.SYNCUNIQUEID)) {
                                    // A row that has a unique ID but an empty SYNCID1 is skipped
                                    // completely.
                                    if (!string.IsNullOrEmpty(rec.SYNCID1)) {
                                        CPerson updExt = null;
                                        updExt = this._ExtDBAccess.GetPersonByUniqueID(rec.SYNCUNIQUEID);
                                        // The person only counts as present if it has a UniqueID.
                                        // The linked IDs are compared without regard to case:
                                        // "I12" against "i12" leaves the row alone, while a stored
                                        // "I12" against an external "I15" makes SYNCID1 "I15".
                                        if (updExt != null && !string.IsNullOrEmpty(updExt.UniqueID)) {
                                            if (string.Compare(updExt.LinkedID, rec.SYNCID1, true) != 0) {
                                                LogUtil.Log($"External Sync Update  UniqueID: {rec.SYNCUNIQUEID}  SyncID1: {rec.SYNCID1}  Ext.LinkedID: {updExt.LinkedID}");
                                                rec.SYNCID1 = updExt.LinkedID;
                                                UpdateSyncRecord(rec.ID, rootRecordType, rec);
                                                xfersMade = true;
                                            }
                                        } else {
                                            // The person is gone, so the link is cleared unless
                                            // the row already holds the "?" placeholder. Clearing
                                            // sets SYNCFILEID to null and both IDs to empty, which
                                            // detaches the row from the external file.
                                            if (rec.SYNCID1 != "?") {
                                                LogUtil.Log($"External Sync Update  Rec No longer exists SyncID1: {rec.SYNCID1}");
                                                rec.SYNCFILEID = null;
                                                rec.SYNCID1 = "";
                                                rec.SYNCUNIQUEID = "";
                                                UpdateSyncRecord(rec.ID, rootRecordType, rec);
                                                xfersMade = true;
                                            }
                                        }
                                    }
                                } else if (rec.SYNCID1 == "?" && !string.IsNullOrEmpty(rec.UIDLIST)) {
                                    // A negative row number means UIDLIST was not found in the
                                    // directory, and the row stays unresolved. A row number of
                                    // zero or more is used to read table 0 of the other data
                                    // access dataset.
                                    int uidrw = this.GetExtOtherDataAccess().UIDDirectory.FindRowNo(rec.UIDLIST);
                                    if (uidrw >= 0) {
                                        LogUtil.Log($"External Sync Update [Link Established] UniqueID: {rec.SYNCUNIQUEID}  SyncID1: {rec.SYNCID1} ");

                                        // The external row supplies both halves of the link: its
                                        // UniqueID column fills SYNCUNIQUEID and its LinkedID
                                        // column fills SYNCID1, which replaces the "?".
                                        var uids = this.GetExtOtherDataAccess().GetDataSetRow(0, uidrw);
                                        rec.SYNCUNIQUEID = uids["UniqueID"].ToString();
                                        rec.SYNCID1 = uids["LinkedID"].ToString();
                                        UpdateSyncRecord(rec.ID, rootRecordType, rec);
                                        xfersMade = true;
                                    }
                                }
                            }
                            break;
                        }
                    case ESyncType.Source: {
                            // A Source row is considered only when it has both a name and a
                            // SYNCID1. Unresolved "?" rows are matched by name. Rows that are
                            // already linked are checked against the current name matches.
                            foreach (DTMGridModelVM rec in extRecs) {
                                if (!string.IsNullOrEmpty(rec.NameCol1) && !string.IsNullOrEmpty(rec.SYNCID1)) {
                                    if (rec.SYNCID1 == "?") {
                                        // The whole row is passed, so the lookup can use more than
                                        // NameCol1. The result is a list of external source IDs.
                                        List<long> matchedRecords = this._ExtDBAccess.GetSourceListByName(rec);
                                        // With several matches the row cannot be linked safely.
                                        // The user is only warned and the row keeps "?" for manual
                                        // linking. With exactly one match, that match is adopted.
                                        // With none, nothing changes.
                                        if (matchedRecords.Count > 1) {
                                            string name, altname;
                                            // In Full titling mode NameCol1 is the primary text
                                            // and AltNameCol1 the secondary; in any other mode
                                            // they are swapped. The warning therefore leads with
                                            // the column the current mode treats as the name.
                                            if (this._configService.GetOptions().SourceTitlingMode == ESourceTitlingMode.Full) {
                                                name = rec.NameCol1;
                                                altname = rec.AltNameCol1;
                                            } else {
                                                name = rec.AltNameCol1;
                                                altname = rec.NameCol1;
                                            }
                                            // The wording depends on which text is empty. When
                                            // both are present, both are shown, with the second
                                            // labelled as the source title.
                                            if (string.IsNullOrEmpty(name)) {
                                                this._dialogService.ShowWarningMessage(
                                                    $"Unable to identify determine the external ID for source {altname}"
                                                    + Environment.NewLine + "(Multiple sources exist with the same name in the external file.)"
                                                    + Environment.NewLine + "Identify the desired source and link the ID value manually.",
                                                    "Multiple Source Matches");

                                            } else if (string.IsNullOrEmpty(altname)) {
                                                this._dialogService.ShowWarningMessage(
                                                    $"Unable to identify determine the external ID for source {name}"
                                                    + Environment.NewLine + "(Multiple sources exist with the same name in the external file.)"
                                                    + Environment.NewLine + "Identify the desired source and link the ID value manually.",
                                                    "Multiple Source Matches");
                                            } else {
                                                this._dialogService.ShowWarningMessage(
                                                    $"Unable to identify determine the external ID for source named {name}"
                                                    + Environment.NewLine + $"Source Title: {altname}"
                                                    + Environment.NewLine + "(Multiple sources exist with the same name in the external file.)"
                                                    + Environment.NewLine + "Identify the desired source and link the ID value manually.",
                                                    "Multiple Source Matches");

                                            }
                                        } else if (matchedRecords.Count == 1) {
                                            LogUtil.Log($"External Sync Update  Replacement...UniqueID: {rec.SYNCUNIQUEID}  SyncID1: {rec.SYNCID1}");
                                            // The external source ID is stored as both SYNCID1 and
                                            // SYNCUNIQUEID. For example, a single match of 42
                                            // makes both "42".
                                            rec.SYNCID1 = matchedRecords[0].ToString();
                                            rec.SYNCUNIQUEID = matchedRecords[0].ToString();
                                            UpdateSyncRecord(rec.ID, rootRecordType, rec);
                                            xfersMade = true;
                                        }
                                    } else {
                                        // An already linked row is checked by looking up the
                                        // external sources that carry the same name.
                                        List<long> matchedRecords = this._ExtDBAccess.GetSourceListByName(rec);
                                        // With no name match, the stored SYNCID1 is looked up
                                        // directly. The link is cleared only if that source is
                                        // missing or has neither a title nor a label, so a source
                                        // renamed in the external file keeps its link.
                                        if (matchedRecords.Count == 0) {
                                            CSource updExt = this._ExtDBAccess.GetSourceBySrcID(rec.SYNCID1);
                                            if (updExt == null || (string.IsNullOrEmpty(updExt.SourceTitle) && string.IsNullOrEmpty(updExt.SourceLabel))) {
                                                LogUtil.Log($"External Sync Update  SRC Rec No longer exists SyncID1: {rec.NameCol1}");
                                                rec.SYNCFILEID = null;
                                                rec.SYNCID1 = "";
                                                rec.SYNCUNIQUEID = "";
                                                UpdateSyncRecord(rec.ID, rootRecordType, rec);
                                                xfersMade = true;
                                            }
                                        } else {
                                            // The old link is valid if SYNCUNIQUEID parses as a
                                            // number that is among the name matches. If it does
                                            // not parse, the row is left unchanged. For example,
                                            // "42" with matches [17, 42] is kept, with [17] it
                                            // becomes 17, and with [17, 19] the user is warned and
                                            // the link is cleared.
                                            bool matched = false;
                                            long oldLink;
                                            if (long.TryParse(rec.SYNCUNIQUEID, out oldLink)) {
                                                foreach (long mrec in matchedRecords) {
                                                    if (oldLink == mrec) {
                                                        matched = true;
                                                        break;
                                                    }
                                                }
                                                if (!matched) {
                                                    // alternate link is not valid
                                                    if (matchedRecords.Count == 1) {
                                                        LogUtil.Log($"External Sync Update SRC Replacement...UniqueID: {rec.SYNCUNIQUEID}  SyncID1: {rec.SYNCID1}");
                                                        rec.SYNCID1 = matchedRecords[0].ToString();
                                                        rec.SYNCUNIQUEID = matchedRecords[0].ToString();
                                                        UpdateSyncRecord(rec.ID, rootRecordType, rec);
                                                        xfersMade = true;
                                                    } else if (matchedRecords.Count > 1) {
                                                        string name, altname;
                                                        if (this._configService.GetOptions().SourceTitlingMode == ESourceTitlingMode.Full) {
                                                            name = rec.NameCol1;
                                                            altname = rec.AltNameCol1;
                                                        } else {
                                                            name = rec.AltNameCol1;
                                                            altname = rec.NameCol1;
                                                        }
                                                        if (string.IsNullOrEmpty(name)) {
                                                            this._dialogService.ShowWarningMessage(
                                                                $"Unable to identify determine the external ID for source {altname}"
                                                                + Environment.NewLine + "(Multiple sources exist with the same name in the external file.)"
                                                                + Environment.NewLine + "Identify the desired source and link the ID value manually.",
                                                                "Multiple Source Matches");

                                                        } else if (string.IsNullOrEmpty(altname)) {
                                                            this._dialogService.ShowWarningMessage(
                                                                $"Unable to identify determine the external ID for source {name}"
                                                                + Environment.NewLine + "(Multiple sources exist with the same name in the external file.)"
                                                                + Environment.NewLine + "Identify the desired source and link the ID value manually.",
                                                                "Multiple Source Matches");
                                                        } else {
                                                            this._dialogService.ShowWarningMessage(
                                                                $"Unable to identify determine the external ID for source named {name}"
                                                                + Environment.NewLine + $"Source Title: {altname}"
                                                                + Environment.NewLine + "(Multiple sources exist with the same name in the external file.)"
                                                                + Environment.NewLine + "Identify the desired source and link the ID value manually.",
                                                                "Multiple Source Matches");
                                                        }

                                                        // After the warning the link is cleared. The row
                                                        // then points at neither candidate, so the source
                                                        // has to be linked manually.
                                                        LogUtil.Log($"External Sync Update SRC Rec No longer exists SyncID1: {rec.SYNCID1}");
                                                        rec.SYNCFILEID = null;
                                                        rec.SYNCID1 = "";
                                                        rec.SYNCUNIQUEID = "";
                                                        UpdateSyncRecord(rec.ID, rootRecordType, rec);
                                                        xfersMade = true;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }

                            }

                            break;
                        }

                    // Follows the Source logic, with three differences: matching uses NameCol1
                    // only, there is a single warning text, and existence is checked through a
                    // numeric ID and the repository's AddrName.
                    case ESyncType.Repository: {

                            foreach (DTMGridModelVM rec in extRecs) {
                                if (!string.IsNullOrEmpty(rec.NameCol1) && !string.IsNullOrEmpty(rec.SYNCID1)) {
                                    if (rec.SYNCID1 == "?") {
                                        List<long> matchedRecords = this._ExtDBAccess.GetRepositoryListByName(rec.NameCol1);
                                        // Several repositories with the same name produce only a
                                        // warning, and the row keeps "?". A single match is stored
                                        // as both SYNCID1 and SYNCUNIQUEID.
                                        if (matchedRecords.Count > 1) {
                                            this._dialogService.ShowWarningMessage(
                                                $"Unable to identify determine the external ID for repository {rec.NameCol1}"
                                                + Environment.NewLine + "(Multiple repositories exist with the same name in the external file.)"
                                                + Environment.NewLine + "Identify the desired repository and link the ID value manually.",
                                                "Multiple Repository Matches");
                                        } else if (matchedRecords.Count == 1) {
                                            LogUtil.Log($"External Sync Update  REPOS Replacement...UniqueID: {rec.SYNCUNIQUEID}  SyncID1: {rec.SYNCID1}");
                                            rec.SYNCID1 = matchedRecords[0].ToString();
                                            rec.SYNCUNIQUEID = matchedRecords[0].ToString();
                                            UpdateSyncRecord(rec.ID, rootRecordType, rec);
                                            xfersMade = true;
                                        }
                                    } else {
                                        List<long> matchedRecords = this._ExtDBAccess.GetRepositoryListByName(rec.NameCol1);
                                        // With no name match, the stored SYNCID1 must parse as a
                                        // number before the repository can be looked up. A
                                        // non-numeric ID leaves the row untouched.
                                        if (matchedRecords.Count == 0) {
                                            long syncID;
                                            if (long.TryParse(rec.SYNCID1, out syncID)) {
                                                CRepository updExt = this._ExtDBAccess.GetRepositoryByID(syncID);
                                                // A repository that is missing, or has an empty
                                                // AddrName, is treated as deleted, and its link is
                                                // cleared in the same way as for subjects and
                                                // sources.
                                                if (updExt == null || string.IsNullOrEmpty(updExt.AddrName)) {
                                                    // no longer exists
                                                    LogUtil.Log($"External Sync Update REPOS Replacement...UniqueID: {rec.SYNCUNIQUEID}  SyncID1: {rec.SYNCID1}");
                                                    rec.SYNCFILEID = null;
                                                    rec.SYNCID1 = "";
                                                    rec.SYNCUNIQUEID = "";
                                                    UpdateSyncRecord(rec.ID, rootRecordType, rec);
                                                    xfersMade = true;
                                                }
                                            }
                                        } else {
                                            // The old link survives only when SYNCUNIQUEID parses
                                            // and appears among the name matches. One other match
                                            // replaces it. Several matches produce a warning and
                                            // clear the link.
                                            bool matched = false;
                                            long oldLink;
                                            if (long.TryParse(rec.SYNCUNIQUEID, out oldLink)) {
                                                foreach (long mrec in matchedRecords) {
                                                    if (oldLink == mrec) {
                                                        matched = true;
                                                        break;
                                                    }
                                                }
                                                if (!matched) {
                                                    // alternate link is not valid
                                                    if (matchedRecords.Count == 1) {
                                                        LogUtil.Log($"External Sync Update REPOS Replacement...UniqueID: {rec.SYNCUNIQUEID}  SyncID1: {rec.SYNCID1}");
                                                        rec.SYNCID1 = matchedRecords[0].ToString();
                                                        rec.SYNCUNIQUEID = matchedRecords[0].ToString();
                                                        UpdateSyncRecord(rec.ID, rootRecordType, rec);
                                                        xfersMade = true;
                                                    } else if (matchedRecords.Count > 1) {
                                                        this._dialogService.ShowWarningMessage(
                                                            $"Unable to identify determine the external ID for repository {rec.NameCol1}"
                                                            + Environment.NewLine + "(Multiple repositories exist with the same name in the external file.)"
                                                            + Environment.NewLine + "Identify the desired repository and link the ID value manually.",
                                                            "Multiple Repository Matches");

                                                        // The link is cleared after the warning, so the
                                                        // repository must be linked again by hand.
                                                        LogUtil.Log($"External Sync Update REPOS Rec No longer exists SyncID1: {rec.SYNCID1}");
                                                        rec.SYNCFILEID = null;
                                                        rec.SYNCID1 = "";
                                                        rec.SYNCUNIQUEID = "";
                                                        UpdateSyncRecord(rec.ID, rootRecordType, rec);
                                                        xfersMade = true;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            break;
                        }
                }
            // The caller can use this flag to decide whether the sync data needs to be refreshed.
            return xfersMade;
        }

        /// <summary>
        /// Builds a CPerson from the Fenvalix SUBJECT whose ID is given as text in the grid row's
        /// SYNCID1. Each name part is resolved through its own lookup table, and the events are
        /// copied across. Any exception is logged and shown to the user as non-critical, and the
        /// method then returns null.
        /// </summary>
        public CPerson GetExtFenvalixPerson(DTMGridModelVM fenvalixGridModel) {
            CPerson PRsn = null;
            long sbID;
            SUBJECT subRec = null;

            try {
                // The person is created before the subject is read, so the fields that are not
                // filled keep their defaults.
                PRsn = new CPerson();
                if (!string.IsNullOrEmpty(fenvalixGridModel.SYNCID1)) {
                    // A SYNCID1 that does not parse as a number skips every subject lookup.
                    if (long.TryParse(fenvalixGridModel.SYNCID1, out sbID)) {
                        subRec = this._fenvalix2DataService.GetFenvalixEntity<SUBJECT>(sbID);
                        // A name ID that is null or not positive gives an empty string and no
                        // lookup. For example, NAMEID1 = 0 gives an empty Surname, while NAMEID1 =
                        // 7 reads NAMETEXT from NAME1LOOKUP row 7.
                        PRsn.Surname = (subRec.NAMEID1 == null || subRec.NAMEID1 <= 0) ? String.Empty :
                            this._fenvalix2DataService.GetFenvalixEntity<NAME1LOOKUP>((long)subRec.NAMEID1).NAMETEXT;
                        PRsn.Given = (subRec.NAMEID2 == null || subRec.NAMEID2 <= 0) ? String.Empty :
                            this._fenvalix2DataService.GetFenvalixEntity<NAME2LOOKUP>((long)subRec.NAMEID2).NAMETEXT;
                        PRsn.Prefix = (subRec.NAMEID3 == null || subRec.NAMEID3 <= 0) ? String.Empty :
                            this._fenvalix2DataService.GetFenvalixEntity<NAME3LOOKUP>((long)subRec.NAMEID3).NAMETEXT;
                        PRsn.Suffix = (subRec.NAMEID4 == null || subRec.NAMEID4 <= 0) ? String.Empty :
                            this._fenvalix2DataService.GetFenvalixEntity<NAME4LOOKUP>((long)subRec.NAMEID4).NAMETEXT;
                        // Events 1, 2 and 3 of the subject become birth, marriage and death, each
                        // with its date and location.
                        PRsn.BirthYear = subRec.EVENT1DATE;
                        PRsn.BirthLoc = subRec.EVENT1LOCATION;
                        PRsn.MarriageYear = subRec.EVENT2DATE;
                        PRsn.MarriageLoc = subRec.EVENT2LOCATION;
                        PRsn.DeathYear = subRec.EVENT3DATE;
                        PRsn.DeathLoc = subRec.EVENT3LOCATION;
                        PRsn.MarriedNames = subRec.MARRIEDNAMES;

                    }
                }
                // LinkedID and UniqueID both hold the subject ID as text. The external side of
                // RecheckSyncLinks compares LinkedID against SYNCID1.
                PRsn.LinkedID = subRec.SUBJECTID.ToString();
                PRsn.UniqueID = subRec.SUBJECTID.ToString();
                return PRsn;

            } catch (Exception ex) {
                LogUtil.LogException(ex);
                // The exception text is passed as detail along with the fixed message and a
                // continue prompt.
                this._dialogService.ShowNonCriticalExceptionMessage("An error occurred while retrievingn external Subject records.", "Click Continue to restore original database.", ex.Message, true);
                return null;
            }
        }
        public IFenvalixDialogService GetDialogService() {
            return this._dialogService;
        }
        public IConfigService GetConfigService() {
            return this._configService;
        }
        public IDataService GetCurrentDataService() {
            return this._dataService;
        }

        /// <summary>
        /// Returns the display label of the alternate-ID field for a handling mode and external
        /// file type, and puts the external program's name into extDbName. The integer value of
        /// altID indexes idnames, and slot 1 is overridden for each type. For example, slot 1 with
        /// GDCPC returns "REFN" and extDbName "GEDCOM", while slot 2 returns "AFN" for every type
        /// shown.
        /// </summary>
        public string GetAdvancedOptionText(EAltIDHandling altID, EFileInterfaceType extFileType, out string extDbName) {
            extDbName = "";
            // None, or any lower value, returns an empty label and leaves extDbName empty.
            if (altID > EAltIDHandling.None) {
                // A fresh array is built on each call, so a per-type override of slot 1 never
                // carries over to a later call.
                string[] idnames = { "", "User ID", "AFN", "FamilySearch ID" };
                switch (extFileType) {
                    case EFileInterfaceType.CLZ2:
                        extDbName = "Legacy";
                        break;

                    case EFileInterfaceType.GDCPC:
                        extDbName = "GEDCOM";
                        idnames[1] = "REFN";
                        break;

                    case EFileInterfaceType.RMGPC:
                        extDbName = "RootsMagic";
                        idnames[1] = "Reference No";
                        break;

                    // CLZAPP has no label at all. It returns at once and extDbName stays empty.
                    case EFileInterfaceType.CLZAPP:
                        return "";
                    case EFileInterfaceType.FTMPC:
                        extDbName = "Family Historian";
                        idnames[1] = "Custom ID";
                        break;
                    case EFileInterfaceType.AQPC:
                        extDbName = "Ancestral Quest";
                        idnames[1] = "REFN";

                        break;
                    // Other file types use the generic labels and return an empty extDbName.
                    default:
                        break;
                }

                return idnames[(int)altID];
            } else {
                return "";
            }
        }

        /// <summary>
        /// This getter and the setters below pass transfer settings straight through to the current
        /// data service's data access layer.
        /// </summary>
        public long? GetLastTransferExternalID() {
            return this._dataService.GetDataAccess().GetLastTransferExternalID();
        }
        public EAltIDHandling GetImportAltID() {
            return this._dataService.GetDataAccess().GetImportAltID();
        }
        public EAltIDHandling GetExportAltID() {
            return this._dataService.GetDataAccess().GetExportAltID();
        }
        /// <summary>
        /// A stored null means no explicit choice was saved, so the default applies. This matches
        /// SetExportUIDs, which stores null whenever the chosen value equals the default.
        /// </summary>
        public bool GetExportUIDs() {
            bool? sysvar = this._dataService.GetDataAccess().GetExportUIDs();
            if (!sysvar.HasValue) {
                return GetDefaultExportUIDSetting();
            } else if (sysvar.Value == true) {
                return true;
            } else {
                return false;
            }

        }

        /// <summary>
        /// Deletes the sync-file records that the data access layer reports as obsolete for the
        /// given path and external ID. If one of them is the primary external file, the primary
        /// reference is cleared first, so it never names a deleted record. A null SYNCFILEID is
        /// passed on as 0.
        /// </summary>
        public void DeleteOverwrittenLink(string extPath, long extID) {
            var dlFiles = this._dataService.GetDataAccess().GetObsoleteSyncFiles(extPath, extID);
            var primaryExtId = this._dataService.GetPrimaryExternalID();
            foreach (var dlg in dlFiles) {
                // clear the primary if it is about to be removed
                if (primaryExtId == dlg.SYNCFILEID) {
                    this._dataService.SetPrimaryExternalID(null);
                }
                this._dataService.DeleteExternalFile(dlg.SYNCFILEID.GetValueOrDefault());
            }
        }

        public void SetLastTransferExternalID(string extID) {
            this._dataService.GetDataAccess().SetLastTransferExternalID(extID);
        }

        public void SetImportAltID(EAltIDHandling importAltID) {
            this._dataService.GetDataAccess().SetImportAltID(importAltID);
        }

        public void SetExportAltID(EAltIDHandling exportAltID) {
            this._dataService.GetDataAccess().SetExportAltID(exportAltID);
        }

        /// <summary>
        /// Caches the choice in _exportUIDs and persists only a value that differs from the
        /// default. For example, if the default is true, setting true stores null, and
        /// GetExportUIDs later returns whatever the default is at that time.
        /// </summary>
        public void SetExportUIDs(bool exportUID) {
            this._exportUIDs = exportUID;
            bool? exportValue = exportUID;
            if (exportUID == GetDefaultExportUIDSetting()) {
                exportValue = null;
            }
            this._dataService.GetDataAccess().SetExportUIDs(exportValue);
        }

        /// <summary>
        /// Messenger handler for import and export log messages (Cleanup unregisters it). The
        /// description and technical information go to the transfer log at the message's priority.
        /// An exception's message is logged as an error and then the full exception is logged.
        /// Counters and flags are updated for every message, even an empty one.
        /// </summary>
        private void ImptExptLogMessage(ImportExportLogMessage obj) {
            if (!string.IsNullOrEmpty(obj.Description)) {
                LogUtil.XLog(obj.Description, obj.Priority);
            }
            if (obj.exception != null) {
                if (!string.IsNullOrEmpty(obj.exception.Message)) {
                    LogUtil.XLog(obj.exception.Message, ELogPriority.Error);
                }
                LogUtil.LogException(obj.exception);
            }
            if (!string.IsNullOrEmpty(obj.TechInfo)) {
                LogUtil.XLog(obj.TechInfo, obj.Priority);
                // The technical information also goes to the general log, besides the transfer
                // log.
                LogUtil.Log(obj.TechInfo);
                
            }

            // Counts follow the stated priority only. A message that carries an exception but has
            // Information priority adds to neither count.
            switch (obj.Priority) {
                case ELogPriority.Warning:
                    _warningCount++;
                    break;
                case ELogPriority.Error:
                    _errorCount++;
                    break;
                case ELogPriority.Information:
                    break;
            }
            // Once any message asks for restoration, the flag stays set for the rest of this
            // instance's life.
            _needsRestoration = _needsRestoration || obj.NeedsRestoration;
            // The last message with a non-empty file status wins.
            if (!string.IsNullOrEmpty(obj.fileStatusMsg)) {
                _finalFileStatusMessage = obj.fileStatusMsg;
            }
        }

        public int GetWarningCount() {
            return this._warningCount;
        }

        public int GetErrorCount() {
            return this._errorCount;
        }

        /// <summary>
        /// Messenger handler with two roles. A Setup message only prepares the transfer log for the
        /// two file paths and the transfer type. Any other message shows a summary of the counts
        /// gathered so far. For example, 2 errors and 5 warnings report both, 0 errors and 3
        /// warnings report warnings only, and zero of both shows no dialog.
        /// </summary>
        private void ShowInputErrorStatus(InputErrorStatusMessage obj) {
            if (obj.Setup) {
                LogUtil.SetupXferLog(obj.FenvalixFilePath, obj.OtherFilePath, obj.DataTransferType);
                return;

            }
            int warningCount = GetWarningCount();
            int errorCount = GetErrorCount();
            string msg = string.Empty;
            // Errors take precedence: when there are any, the message names both counts and warns
            // that the data set is likely incomplete.
            if (errorCount > 0) {
                msg = $"{errorCount.ToString()} errors and {warningCount.ToString()} warnings were recorded while reading the external file. Resulting data set is likely incomplete.";

            } else if (warningCount > 0) {
                msg = $"{warningCount.ToString()} warnings were recorded while reading the external file. ";
            }

            if (!string.IsNullOrEmpty(msg)) {
                this._dialogService.ShowImpExpCompletionMessage(
                    msg,
                    "View the log file for more specific information.  Resolve issues before doing any further imports or exports.  For assistance, contact Fenvalix support.",
                    "",
                    true
                    );

            }

        }

        public bool NeedsRestoration() {
            return _needsRestoration;
        }

        public string GetFileStatusMessage() {
            return _finalFileStatusMessage;
        }

        /// <summary>
        /// New projects are transferred with a null target ID so that they are created. Projects
        /// that need an update are transferred onto their CurrentID. Unchanged projects are
        /// skipped. The method always returns true.
        /// </summary>
        private bool DoProjectsImport() {
            foreach (var rec in this._projectTransfers.XferDict) {
                long projectId = rec.Key;
                var transferObj = rec.Value;
                if (transferObj.IsNew) {
                    XferInProjects(projectId, null);
                } else if (transferObj.NeedsUpdate) {
                    XferInProjects(projectId, transferObj.CurrentID);
                }

            }
            return true;
        }


        /// <summary>
        /// Transfers subjects and advances the progress value by progressIncr for each one
        /// transferred, but sends a status only on every tenth. For example, a start of 0.2 with an
        /// increment of 0.001 sends 0.21 after ten transfers. Only the non-CLZPC path uses
        /// inclMedia. Updates pass the whole transfer object rather than its CurrentID.
        /// </summary>
        private bool DoSubjectsImport(double progressValue, double progressIncr, bool inclMedia) {
            double newprogVal = progressValue;
            int trigVbl = 10;
            string progMsg = "Importing Subjects...";
            if (this._fileType != EFileInterfaceType.CLZPC) {
                foreach (var rec in this._subjectTransfers.XferDict) {
                    long subjectId = rec.Key;
                    var transferObj = rec.Value;
                    // lastXfer starts at CurrentID, but media is transferred only for subjects
                    // that were new or updated in this pass, and only when the resulting ID is
                    // positive.
                    long? lastXfer = transferObj.CurrentID;
                    if (transferObj.IsNew) {
                        lastXfer = XferInSubject(subjectId, null);

                    } else if (transferObj.NeedsUpdate) {
                        lastXfer = XferInSubject(subjectId, transferObj);
                    }
                    if (transferObj.IsNew || transferObj.NeedsUpdate) {
                        newprogVal += progressIncr;
                        // The countdown restarts at 10 after each status message, which limits how
                        // often the UI is updated.
                        trigVbl--;
                        if (trigVbl == 0) {
                            trigVbl = 10;
                            SendStatusMessage(progMsg, newprogVal);
                        }
                    }
                    if (inclMedia) {
                        if ((transferObj.IsNew || transferObj.NeedsUpdate) && lastXfer.HasValue && lastXfer > 0) {
                            XferInSubjectMedia(subjectId, lastXfer.Value);
                        }
                    }

                }
            } else {
                // In the CLZPC path subjects are transferred without their media, whatever
                // inclMedia says.
                foreach (var rec in this._subjectTransfers.XferDict) {
                    long subjectId = rec.Key;
                    var transferObj = rec.Value;
                    if (transferObj.IsNew) {
                        XferInSubject(subjectId, null);
                    } else if (transferObj.NeedsUpdate) {
                        XferInSubject(subjectId, transferObj);
                    }
                    if (transferObj.IsNew || transferObj.NeedsUpdate) {
                        newprogVal += progressIncr;
                        trigVbl--;
                        if (trigVbl == 0) {
                            trigVbl = 10;
                            
                            SendStatusMessage(progMsg, newprogVal);
                        }
                    }
                }

            }

            return true;
        }


        /// <summary>
        /// Sends one status at progressValue + 0.01 at the start, then sends that same value again
        /// after each repository that is transferred.
        /// </summary>
        private bool DoRepositoriesImport(double progressValue, double progressIncr, bool inclMedia) {
            double newProgVal = progressValue + 0.01D;
            string progMessage = "Importing Repositories...";

            SendStatusMessage(progMessage, newProgVal);

            foreach (var rec in this._repositoryTransfers.XferDict) {
                long repositoryId = rec.Key;
                var transferObj = rec.Value;
                long? lastXfer = transferObj.CurrentID;
                if (transferObj.IsNew) {
                    lastXfer = XferInRepositories(repositoryId, null);

                } else if (transferObj.NeedsUpdate) {
                    lastXfer = XferInRepositories(repositoryId, transferObj.CurrentID);
                }

                if (inclMedia) {
                    // Media links are transferred only for repositories changed in this pass that
                    // ended with a positive ID. IsNew tells the media transfer whether the owner
                    // was just created.
                    if ((transferObj.IsNew || transferObj.NeedsUpdate) && lastXfer.HasValue && lastXfer > 0) {
                        XferInOwnerMediaLinks(repositoryId, lastXfer.Value, transferObj.IsNew, EMediaOwnerType.REPOSITORY);
                    }
                }
                if (transferObj.IsNew || transferObj.NeedsUpdate) {
                    SendStatusMessage(progMessage, newProgVal);
                }
            }
            return true;
        }
        /// <summary>
        /// Transfers each new or changed research objective and then its research targets. The
        /// targets are linked only when the objective's transfer produced a positive ID.
        /// </summary>
        private bool DoResearchObjectivesImport() {
            foreach (var rec in this._objectiveTransfers.XferDict) {
                long objectivesId = rec.Key;
                var transferObj = rec.Value;
                long? lastXfer = transferObj.CurrentID;
                if (transferObj.IsNew) {
                    lastXfer = XferInResearchObjectives(objectivesId, null);

                } else if (transferObj.NeedsUpdate) {
                    lastXfer = XferInResearchObjectives(objectivesId, transferObj.CurrentID);
                }

                if (transferObj.IsNew || transferObj.NeedsUpdate) {
                    if ((lastXfer != null) && lastXfer > 0) {
                        XferInResearchTargets(objectivesId, lastXfer.Value, transferObj.IsNew);
                    }
                }
            }

            return true;
        }
        /// <summary>
        /// Transfers sources, with progress every fifth transferred source starting from
        /// progressValue + 0.01. It returns false, stopping the remaining sources, as soon as
        /// lastXfer has no value. This also happens for an unchanged source whose CurrentID is
        /// null.
        /// </summary>
        private bool DoSourcesImport(TransferRules rules, double progressValue, double progressIncr) {
            double newProgVal = progressValue + 0.01D;
            int trigVbl = 5;
            string progMessage = "Importing Sources...";

            SendStatusMessage(progMessage, newProgVal);

            foreach (var rec in this._sourceTransfers.XferDict) {
                long sourceId = rec.Key;
                var transferObj = rec.Value;
                long? lastXfer = transferObj.CurrentID;
                if (transferObj.IsNew) {
                    lastXfer = XferInSources(sourceId, null, rules);
                } else if (transferObj.NeedsUpdate) {
                    lastXfer = XferInSources(sourceId, transferObj.CurrentID, rules);
                }

                // A null result ends the whole source import immediately, and the caller sees
                // false.
                if (!lastXfer.HasValue) {
                    // must have had a problem - abort

                    return false;
                }
                // Media links depend on rules.AlwaysIncludeMedia and are transferred only for
                // sources changed in this pass that have a positive ID.
                if (rules.AlwaysIncludeMedia) {
                    if ((transferObj.IsNew || transferObj.NeedsUpdate) && lastXfer.HasValue && lastXfer > 0) {
                        XferInOwnerMediaLinks(sourceId, lastXfer.Value, transferObj.IsNew, EMediaOwnerType.SOURCE);
                    }

                }

                if (transferObj.IsNew || transferObj.NeedsUpdate) {
                    newProgVal += progressIncr;
                    trigVbl--;
                    if (trigVbl == 0) {
                        trigVbl = 5;
                        SendStatusMessage(progMessage, newProgVal);
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Unregisters the three messenger handlers so this instance stops receiving messages, then
        /// closes the external access and the Fenvalix database. It can be called more than once,
        /// because each reference is null-checked and then nulled.
        /// </summary>
        public void Cleanup() {
            DevExpress.Mvvm.MessengerExtensions.Unregister<ImportExportLogMessage>(DevExpress.Mvvm.Messenger.Default, this, this.ImptExptLogMessage);
            DevExpress.Mvvm.MessengerExtensions.Unregister<InputErrorStatusMessage>(DevExpress.Mvvm.Messenger.Default, this, this.ShowInputErrorStatus);
            DevExpress.Mvvm.MessengerExtensions.Unregister<FenvalixDataChangeMessage>(DevExpress.Mvvm.Messenger.Default, this, this.OnFenvalixDataChange);
            if (this._ExtDBAccess != null) {
                this._ExtDBAccess.Close();
                this._ExtDBAccess = null;
            }
            if (this._fenvalix2DataService != null) {
                // The database is closed only when it reports itself ready. The reference is
                // dropped in either case.
                if (this._fenvalix2DataService.FenvalixDBReady()) {
                    this._fenvalix2DataService.CloseFenvalixDatabase();
                }
            }
            this._fenvalix2DataService = null;
        }


    }

} //DataService
