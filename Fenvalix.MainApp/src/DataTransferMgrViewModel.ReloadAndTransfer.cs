/*
 * Links rows of the Fenvalix grid to rows of the other file's grid, copies missing vital data from
 * linked people, reloads both grids, rechecks stored sync links, and runs partial transfers,
 * imports and exports. All of it works on shared view-model state: FenvalixGridItemsSet,
 * OtherGridItemsSet, _rootRecordType, _otherType, _rules and the bSyncLinksChecked flag. A reload
 * fills the Fenvalix grid first, then the other grid, then rechecks links. After that,
 * MarkLinkedInOther sets IsLinked on other rows by matching SYNCUNIQUEID values. Link and Unlink
 * write the sync record before re-marking, and each caller of MarkLinkedInOther ends by assigning
 * OtherGridItemsSet null and back.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Input;
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Data.Filtering;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;

namespace Fenvalix.MainApp
{
    public partial class DataTransferMgrViewModel : FenvalixPanelViewModel
    {
        #region Support Methods
        /// <summary>
        /// This method walks through each linked item and checks to see if
        /// some of the Vital records are missing in our database, but available
        /// in the linked item.
        /// </summary>
        private void PerformUpdateVitalsForLinkedPersons()
        {
            
            // The whole update works on SUBJECT records, so any other root record type leaves at
            // once, with no message shown.
            if (RootRecordType != ESyncType.Subject) return;

            // we need the source file type to Get the Person information
            long syncFileID = _ExtDataService.GetExternalLinkModelVM().ExternalFile.SYNCFILEID;
            EFileInterfaceType syncFileType = (EFileInterfaceType)_ExtDataService.GetExternalLinkModelVM().ExternalFile.SYNCFILETYPE;
            // Counts only the subjects actually written; at the end it decides between the
            // refresh-and-report path and the no-updates message.
            int changeCount = 0;

            foreach (DTMGridModelVM item in FenvalixGridItemsSet)
            {
                CPerson sourcePerson = new CPerson();
                // Rows whose SYNCID1 is empty or the "?" placeholder have no usable link and are
                // skipped, so the empty CPerson above is never read for them.
                if(!String.IsNullOrEmpty(item.SYNCID1) && item.SYNCID1 != "?")
                {
                    // The file type decides where the person comes from: another Fenvalix file
                    // through GetExtFenvalixPerson, and any other type through the external data
                    // access by linked ID.
                    if (syncFileType == EFileInterfaceType.Fenvalix)
                    {
                        sourcePerson = _ExtDataService.GetExtFenvalixPerson(item);
                    }
                    else
                    {
                        sourcePerson = _ExtDataService.GetExtOtherDataAccess().GetPersonByLinkedID(item.SYNCID1);
                    }

                    //Prepare to check the differences
                    bool birthDate = String.IsNullOrEmpty(item.Event1Date) && !String.IsNullOrEmpty(sourcePerson.BirthYear);
                    bool birthLoc = String.IsNullOrEmpty(item.Event1Loc) && !String.IsNullOrEmpty(sourcePerson.BirthLoc);
                    bool marDate = String.IsNullOrEmpty(item.Event2Date) && !String.IsNullOrEmpty(sourcePerson.MarriageYear);
                    bool marLoc = String.IsNullOrEmpty(item.Event2Loc) && !String.IsNullOrEmpty(sourcePerson.MarriageLoc);
                    bool deathDate = String.IsNullOrEmpty(item.Event3Date) && !String.IsNullOrEmpty(sourcePerson.DeathYear);
                    bool deathLoc = String.IsNullOrEmpty(item.Event3Loc) && !String.IsNullOrEmpty(sourcePerson.DeathLoc);
                    bool name1 = String.IsNullOrEmpty(item.NameCol1) && !String.IsNullOrEmpty(sourcePerson.Surname);
                    bool name2 = String.IsNullOrEmpty(item.NameCol2) && !String.IsNullOrEmpty(sourcePerson.Given);

                    // Each flag above is true only when the grid row shows the field empty and the
                    // linked person has a value, so a local value is never overwritten. For
                    // example, Event1Date "" with BirthYear "1850" sets birthDate, while
                    // Event1Date "1851" leaves it false even though the source differs. The record
                    // is read and written only when at least one flag is set.
                    if (birthDate || birthLoc || marDate || marLoc || deathDate || deathLoc || name1 || name2)
                    {
                        SUBJECT record = _DataService.GetDataAccess().GetRecord<SUBJECT>(item.ID);
                        // A row whose subject record is not found is skipped and not counted.
                        if (record != null)
                        {
                            if (birthDate) record.EVENT1DATE = sourcePerson.BirthYear;
                            if (birthLoc) record.EVENT1LOCATION = sourcePerson.BirthLoc;
                            if (marDate) record.EVENT2DATE = sourcePerson.MarriageYear;
                            if (marLoc) record.EVENT2LOCATION = sourcePerson.MarriageLoc;
                            // Married names have no flag above. This check uses the stored
                            // record's own field, and on its own it never causes the record to be
                            // read.
                            if (String.IsNullOrEmpty(record.MARRIEDNAMES) && !String.IsNullOrEmpty(sourcePerson.MarriedNames)) record.MARRIEDNAMES = sourcePerson.MarriedNames;
                            if (deathDate) record.EVENT3DATE = sourcePerson.DeathYear;
                            if (deathLoc) record.EVENT3LOCATION = sourcePerson.DeathLoc;
                            // Names are stored as lookup IDs: the surname or given text is saved
                            // as a lookup row, and the ID returned goes into NAMEID1 or NAMEID2.
                            if (name1) record.NAMEID1 = _DataService.SaveFenvalixLookup(new DataAccess.NAME1LOOKUP() { NAMETEXT = sourcePerson.Surname, SUBJECTTYPE = 1 });
                            if (name2) record.NAMEID2 = _DataService.SaveFenvalixLookup(new DataAccess.NAME2LOOKUP() { NAMETEXT = sourcePerson.Given, SUBJECTTYPE = 1 });
                            _DataService.GetDataAccess().UpdateRecord<SUBJECT>(record);
                            _DataService.UpdateOtherSurnames(record.SUBJECTID);
                            changeCount++;
                        }
                    }
                }
            }
            if (changeCount > 0)
            {
                // The grid rows still hold the old empty values, so the Fenvalix grid is read
                // again and other views are told to refresh the subject list.
                ResetFenvalixGridData();
                Messenger.Default.Send<string>(@"REFRESH THE SUBJECTS LIST");
                string message = "{0} linked item(s) had ID values updated.";
                _DialogService.ShowInfoMessage(String.Format(message, changeCount.ToString()), "Linked ID Update", OwnerWindow);
            }
            else
            {
                _DialogService.ShowInfoMessage("No linked item(s) had available updates.", "Linked ID Update", OwnerWindow);
            }
        }

        /// <summary>
        /// Makes a Fenvalix row's link to the ID in its SYNCID1 take effect: it sets SYNCUNIQUEID
        /// and the extra ID columns, saves the sync record, then re-marks and refreshes the other
        /// grid. For subjects in a non-Fenvalix file, it also merges the external person's FSID and
        /// UID list into the subject and may write the SUBJECT record.
        /// </summary>
        private void Link(DTMGridModelVM fenvalixItem)
        {
            // if we're working with subjects and the other file is Fenvalix 9, 
            // we can directly link the original IDs between the 2 files.
            if (RootRecordType == ESyncType.Subject)
            {
                if (_otherType == EFileInterfaceType.Fenvalix)
                {
                   
                    // direct link
                    fenvalixItem.SYNCUNIQUEID = fenvalixItem.SYNCID1;
                    // clear out additional columns that may contain stuff from an
                    // unlinked External source
                    fenvalixItem.SYNCID2 = string.Empty;
                    fenvalixItem.SYNCID3 = string.Empty;
                    fenvalixItem.SYNCID4 = string.Empty;
                    fenvalixItem.UIDLIST = string.Empty;
                }
                else
                {
                    // we have an external file link
                    CPerson sourcePerson = new CPerson();
                    // This replaces the new CPerson above. The event fill-in further down reads
                    // this person on both the linked and the unlinked branch.
                    sourcePerson = _ExtDataService.GetExtOtherDataAccess().GetPersonByLinkedID(fenvalixItem.SYNCID1);
                    // A person whose LinkedID is empty or "?" means the lookup gave no usable
                    // match for SYNCID1.
                    if (!String.IsNullOrEmpty(sourcePerson.LinkedID) && sourcePerson.LinkedID != "?")
                    {
                        fenvalixItem.SYNCUNIQUEID = sourcePerson.UniqueID;
                        fenvalixItem.SYNCID2 = sourcePerson.RefNo;
                        fenvalixItem.SYNCID3 = sourcePerson.AFN;
                        fenvalixItem.SYNCID4 = sourcePerson.FSID;
                        fenvalixItem.UIDLIST = sourcePerson.UID;

                        // An FSFTID already on the subject is kept; only an empty one is filled
                        // from the external FSID.
                        if (String.IsNullOrEmpty(fenvalixItem.SUBJECTFSFTID))
                        {
                            fenvalixItem.SUBJECTFSFTID = sourcePerson.FSID;
                        }
                        // UID lists are merged rather than replaced, so IDs already on the subject
                        // stay.
                        fenvalixItem.SUBJECTUIDLIST = UIDUtils.CombineUIDLists(fenvalixItem.SUBJECTUIDLIST, sourcePerson.UID);
                    }
                    else
                    {
                        // With no usable person, all link columns are cleared. SYNCFILEID is reset
                        // only when LinkedID came back empty, so a "?" result keeps the row tied
                        // to its file.
                        fenvalixItem.SYNCUNIQUEID = "";
                        if (String.IsNullOrEmpty(sourcePerson.LinkedID))
                        {
                            fenvalixItem.SYNCFILEID = 0;
                        }
                        fenvalixItem.SYNCID1 = "";
                        fenvalixItem.SYNCID2 = "";
                        fenvalixItem.SYNCID3 = "";
                        fenvalixItem.SYNCID4 = "";
                        fenvalixItem.UIDLIST = "";
                        string fsID, uidList;
                        // With the external IDs gone, the subject's FSFTID and UID list are
                        // rebuilt by the data service from what is stored for this record.
                        _DataService.RebuildSyncIDs(_rootRecordType, fenvalixItem.ID, out fsID, out uidList);
                        fenvalixItem.SUBJECTFSFTID = fsID;
                        fenvalixItem.SUBJECTUIDLIST = uidList;
                    }

                    // The subject is written only if the IDs actually changed. Like the vitals
                    // update above, these event fields are filled only when empty and the
                    // external person has a value.
                    if (fenvalixItem.SUBJECTFSFTIDIsChanged || fenvalixItem.SUBJECTUIDLISTIsChanged)
                    {
                        SUBJECT record = _DataService.GetDataAccess().GetRecord<SUBJECT>(fenvalixItem.ID);
                        if (record != null)
                        {
                            // The record takes the grid row's ID values so the database matches
                            // what the row now shows.
                            record.FSFTID = fenvalixItem.SUBJECTFSFTID;
                            record.UIDLIST = fenvalixItem.SUBJECTUIDLIST;
                            // fill in any existing events if not already filled in and we have the 
                            // external data from the other file
                            // this is because we were unable to save any source events during the initial 
                            // Get External file read
                            if (String.IsNullOrEmpty(record.EVENT1DATE) && !String.IsNullOrEmpty(sourcePerson.BirthYear)) record.EVENT1DATE = sourcePerson.BirthYear;
                            if (String.IsNullOrEmpty(record.EVENT1LOCATION) && !String.IsNullOrEmpty(sourcePerson.BirthLoc)) record.EVENT1LOCATION = sourcePerson.BirthLoc;
                            if (String.IsNullOrEmpty(record.EVENT3DATE) && !String.IsNullOrEmpty(sourcePerson.DeathYear)) record.EVENT3DATE = sourcePerson.DeathYear;
                            if (String.IsNullOrEmpty(record.EVENT3LOCATION) && !String.IsNullOrEmpty(sourcePerson.DeathLoc)) record.EVENT3LOCATION = sourcePerson.DeathLoc;
                            _DataService.GetDataAccess().UpdateRecord<SUBJECT>(record);
                        }
                    }
                }
            }
            // repositories and sources use the direct values of their unique Ids
            // since this is the defacto unique shared element.
            else
            {
                fenvalixItem.SYNCUNIQUEID = fenvalixItem.SYNCID1;
            }
           
            // Persists the link columns set above, under the row's ID and the current root type,
            // for every branch of this method.
            _ExtDataService.UpdateSyncRecord(fenvalixItem.ID, _rootRecordType, fenvalixItem);
            // Passing the new unique ID marks its row in the other grid even before the Fenvalix grid
            // holds the new link.
            MarkLinkedInOther(fenvalixItem.SYNCUNIQUEID);

            // MarkLinkedInOther changed IsLinked flags in place. Assigning null and then the same
            // collection back passes it through the property setter again.
            ChangeTrackingCollection<DTMGridModelVM> items = OtherGridItemsSet;
            OtherGridItemsSet = null;
            OtherGridItemsSet = items;
        }

        private void Unlink(DTMGridModelVM fenvalixItem)
        {
            long syncFileID = fenvalixItem.SYNCFILEID.GetValueOrDefault();
            // Clearing SYNCFILEID, SYNCUNIQUEID and SYNCID1 removes the link; SYNCID2 to SYNCID4
            // and UIDLIST are left as they are.
            fenvalixItem.SYNCFILEID = 0;
            fenvalixItem.SYNCUNIQUEID = "";
            fenvalixItem.SYNCID1 = "";
            _ExtDataService.UpdateSyncRecord(fenvalixItem.ID, _rootRecordType, fenvalixItem);
            _bCompareLinked = false; // this will cause a reload of the other grid
            // SYNCUNIQUEID was just cleared, so this passes an empty string and MarkLinkedInOther
            // re-marks the whole other grid, which unmarks the row this item pointed to.
            MarkLinkedInOther(fenvalixItem.SYNCUNIQUEID);

            ChangeTrackingCollection<DTMGridModelVM> items = OtherGridItemsSet;
            OtherGridItemsSet = null;
            OtherGridItemsSet = items;

        }

        /// <summary>
        /// Saves the link model's pending links for the current root type under the given file.
        /// Nothing happens when there is no link model or the ID is null, zero or negative, because
        /// a lifted comparison with null is false.
        /// </summary>
        private void SaveExternalLinkList(long? syncfileID)
        {
            ExternalLinkModelVM km = _ExtDataService.GetExternalLinkModelVM();
            if ((km != null) && (syncfileID > 0))
            {
                switch (_rootRecordType)
                {
                    
                    case ESyncType.Subject:
                        _DataService.SaveExternalLinks(km.ExternalSubjectLinks, syncfileID);
                        // For subjects, each newly added link is also stamped with the file ID and
                        // saved one by one as a sync link.
                        foreach (EXTERNALSYNCVM extSync in km.ExternalSubjectLinks.AddedItems)
                        {
                            extSync.SYNCFILEID = syncfileID;
                            _DataService.SaveSyncLink(extSync);
                        }
                        Messenger.Default.Send<string>(@"REFRESH THE SUBJECTS LIST");
                        break;
                    case ESyncType.Source:
                        _DataService.SaveExternalLinks(km.ExternalSourceLinks, syncfileID);
                        Messenger.Default.Send<string>(@"REFRESH THE SOURCES LIST");
                        break;
                    case ESyncType.Repository:
                        _DataService.SaveExternalLinks(km.ExternalRepositoryLinks, syncfileID);
                        Messenger.Default.Send<string>(@"REFRESH THE REPOSITORIES LIST");
                        break;
                   
                   
                    // Other root types, such as Place, Event or Family, save nothing and send no
                    // refresh message.
                    default:
                        break;
                }
            }
        }

        #endregion

        #region Reload Methods


        /// <summary>
        /// Rebuilds the panel: it loads column settings on first use, tells the view to reset its
        /// grids, then reloads both grids, rechecks sync links and re-marks linked rows.
        /// </summary>
        private void ResetGridData()
        {
            // only get the settings if we're at the root level
            if (string.IsNullOrEmpty(_CustomIDColumns))
            {
                // _CustomIDColumns also acts as the loaded check: while it is empty, both setting
                // strings are read again on each call.
                _CustomIDColumns = _DataService.GetSpecialCustomColumns(Constants.DTM_FENVALIX_GRID);
                _DefaultIDColumns = _DataService.GetTemplateGroupDefaultColumns(Constants.DTM_FENVALIX_GRID);
            }

            // Column settings are built only for subject roots, and only while _RtGridColSettings
            // is still null; other roots go straight to the grid reset.
            if (_RtGridColSettings == null && _rootRecordType == ESyncType.Subject)
            {
                // With neither custom nor default columns, the method stops here, before the reset
                // message is sent or any grid is reloaded.
                if (String.IsNullOrEmpty(_CustomIDColumns) && String.IsNullOrEmpty(_DefaultIDColumns))
                {
                    LogUtil.Log("There are no column settings available for the External Files list", ELogPriority.Error);
                    _DialogService.ShowErrorMessage("There are no column settings available for the External Files list", "Display Error", null);
                    return;
                }

                // Only the custom columns are deserialized below, so when they are empty
                // UpdateColumnSettings is called first.
                if (String.IsNullOrEmpty(_CustomIDColumns))
                {
                    this.UpdateColumnSettings();
                }
                // The as cast yields null for a result of another type, and null leads to empty
                // column and sort settings below.
                MainGridSettings dsMembers = Serializer.Deserialize<MainGridSettings>(_CustomIDColumns) as MainGridSettings;

                if (dsMembers != null)
                {
                    foreach (MainGridColumnSettings mgcs in dsMembers.Columns)
                    {
                        switch (mgcs.MappingName)
                        {
                            // The two user-defined columns take their header text from the current
                            // options rather than from the stored settings.
                            case @"ALTFIELD1":
                                mgcs.HeaderText = _ConfigService.GetOptions().UserField1Header;
                                break;
                            case @"ALTFIELD2":
                                mgcs.HeaderText = _ConfigService.GetOptions().UserField2Header;
                                break;
                            default:
                                break;
                        }
                    }
                    // The relabelled settings are written back, so _CustomIDColumns holds the
                    // current header text.
                    _CustomIDColumns = Serializer.Serialize(dsMembers);
                }

                if (dsMembers == null)
                {
                    _RtGridColSettings = new ObservableCollection<MainGridColumnSettings>();
                    _RtGridSortSettings = new List<GridSortSettings>();
                }
                else
                {
                    _RtGridColSettings = new ObservableCollection<MainGridColumnSettings>(dsMembers.Columns.Select(mgcs => mgcs));
                    _RtGridSortSettings = dsMembers.SortDescriptions;
                }
            }
            // The view is asked to reset its grids without saving the column layout, before the
            // data below is loaded.
            Messenger.Default.Send<SetDTMGridMessage>(new SetDTMGridMessage
            {
                RootRecordType = _rootRecordType,
                FileType = _otherType,
                SaveColumns = false,
                ResetGrids = true
            });

       
        
            // refresh the grids
           
            long linkedFileID = 0;
            // linkedFileID stays 0 when there is no link model or its file ID is not positive, and
            // 0 is then passed as the linked file ID.
            if (_ExtDataService != null && _ExtDataService.GetExternalLinkModelVM() != null && _ExtDataService.GetExternalLinkModelVM().ExternalFile.SYNCFILEID > 0)
            {
                linkedFileID = _ExtDataService.GetExternalLinkModelVM().ExternalFile.SYNCFILEID;
            }

            FenvalixGridItemsSet = _ExtDataService.GetCurrentFenvalixDataService().GetDTMGridSync(_rootRecordType, linkedFileID, _otherType, false);
            ResetOtherGridData();
            // One row with SYNCID1 "?" is enough to clear bSyncLinksChecked, so the recheck below
            // runs even if it already ran.
            foreach(DTMGridModelVM km in FenvalixGridItemsSet)
            {
                if (km.SYNCID1 == "?")
                {
                    bSyncLinksChecked = false;
                    break;
                }

            }
            // The recheck runs after both grids are loaded, because it may reload the Fenvalix grid.
            // Marking runs last so it sees the final data.
            RecheckSyncLinks();
            // An empty ID marks every other row that any Fenvalix row links to.
            MarkLinkedInOther("");
            var items = OtherGridItemsSet;
            OtherGridItemsSet = null;
            OtherGridItemsSet = items;
            InvalidateCommands();
        }

        private void ResetFenvalixGridData()
        {
            // Unlike ResetGridData, this reads the file ID without null checks, so it expects a
            // link model with an ExternalFile to exist.
            FenvalixGridItemsSet = _ExtDataService.GetCurrentFenvalixDataService().GetDTMGridSync(_rootRecordType, _ExtDataService.GetExternalLinkModelVM().ExternalFile.SYNCFILEID, _otherType, false);
        }

        private void ResetOtherGridData(bool forceReread = false)
        {
            if (_otherType == EFileInterfaceType.Fenvalix)
            {
                // The other Fenvalix file is read through its own data service. The last argument
                // is true here and false when the current Fenvalix grid is read.
                OtherGridItemsSet = _ExtDataService.GetExtFenvalixDataService().GetDTMGridSync(_rootRecordType, _ExtDataService.GetExternalLinkModelVM().ExternalFile.SYNCFILEID, _otherType, true);
            }
            else
            {
                // if we're requesting a forced reread of the data set, read the doc care options and buid that way
                bool hasDocCare = !forceReread;
                // forceReread and hasDocCare are always opposite: a plain reload passes (false,
                // true) and a forced reread passes (true, false).
                OtherGridItemsSet = _ExtDataService.GetExtOtherDataAccess().GetDTMGridData(_rootRecordType, forceReread,hasDocCare);
            }
        }

        /// <summary>
        /// Sets IsLinked on other-grid rows whose SYNCUNIQUEID matches a Fenvalix row. An empty
        /// argument re-marks from the Fenvalix grid alone. Any other value except "?" does the same
        /// and also marks the row with that ID, while "?" clears every flag and marks nothing.
        /// </summary>
        private void MarkLinkedInOther(string syncUniqueID = "")
        {
            Dictionary<string, int> otherRowIndices = new Dictionary<string, int>();

            int i = 0;
            foreach (DTMGridModelVM otherItem in OtherGridItemsSet)
            {
                // Only the first row with a given ID is indexed. For example, other IDs "A", "B",
                // "A" give {A:0, B:1}, so a Fenvalix row linked to "A" marks row 0 and row 2 stays
                // unlinked.
                if (!otherRowIndices.ContainsKey(otherItem.SYNCUNIQUEID))
                {
                    otherRowIndices.Add(otherItem.SYNCUNIQUEID, i);
                }
                // Every flag is cleared first, so a row stays marked only if a Fenvalix row still
                // points to it.
                otherItem.IsLinked = false;
                i++;

            }

            // we want to force a "clearing" of all previously linked items.
            if (string.IsNullOrEmpty(syncUniqueID))
            {
                foreach (DTMGridModelVM fenvalixItem in FenvalixGridItemsSet)
                {
                    if (!String.IsNullOrEmpty(fenvalixItem.SYNCUNIQUEID) && otherRowIndices.ContainsKey(fenvalixItem.SYNCUNIQUEID))
                    {
                        OtherGridItemsSet[otherRowIndices[fenvalixItem.SYNCUNIQUEID]].IsLinked = true;
                    }
                }
            }
            else if (syncUniqueID != "?")
            {
                foreach (DTMGridModelVM fenvalixItem in FenvalixGridItemsSet)
                {
                    if (!String.IsNullOrEmpty(fenvalixItem.SYNCUNIQUEID) && otherRowIndices.ContainsKey(fenvalixItem.SYNCUNIQUEID))
                    {
                        OtherGridItemsSet[otherRowIndices[fenvalixItem.SYNCUNIQUEID]].IsLinked = true;
                    }
                }
                // This extra mark is the only difference from the empty-argument branch.
                if (otherRowIndices.ContainsKey(syncUniqueID))
                {
                    OtherGridItemsSet[otherRowIndices[syncUniqueID]].IsLinked = true;
                }
            }
        }
        /// <summary>
        /// Asks the external data service to recheck stored links for subjects, sources and
        /// repositories. If any changed, it saves and reloads, then runs automatic UID matching
        /// when that option is on; bSyncLinksChecked keeps it from repeating.
        /// </summary>
        private void RecheckSyncLinks()
        {
            if (!bSyncLinksChecked)
            {
                switch (OtherFileType)
                {
                    case EFileInterfaceType.Access:
                    case EFileInterfaceType.FTBProj:
                    case EFileInterfaceType.FTMBev:
                    case EFileInterfaceType.XLSX:
                        // The non-short-circuit | runs all three rechecks every time. For example,
                        // if the subject recheck returns true, || would skip sources and
                        // repositories, while | still rechecks both.
                        if (_ExtDataService.RecheckSyncLinks(ESyncType.Subject) | _ExtDataService.RecheckSyncLinks(ESyncType.Source) | _ExtDataService.RecheckSyncLinks(ESyncType.Repository))
                        {
                            // Changed links are saved through the save command only when it can
                            // run; the Fenvalix grid is reread either way.
                            if (SaveExternalLinksComand.CanExecute(null)) SaveExternalLinksComand.Execute(null);
                            this.ResetFenvalixGridData();
                            _DialogService.ShowInfoMessage(@"Fenvalix has updated the ID/RIN values to match changes for one or more records in the external file.", "Data Change", OwnerWindow);
                        }
                        break;
                    case EFileInterfaceType.GEDCOM:
                    case EFileInterfaceType.FTMProj:
                        if (_ExtDataService.RecheckSyncLinks(ESyncType.Subject) | _ExtDataService.RecheckSyncLinks(ESyncType.Source) | _ExtDataService.RecheckSyncLinks(ESyncType.Repository))
                        {
                            if (SaveExternalLinksComand.CanExecute(null)) SaveExternalLinksComand.Execute(null);
                            this.ResetFenvalixGridData();
                            // For GEDCOM and FTMProj, the message is shown only in accumulate or
                            // export-only mode; otherwise the update is silent.
                            if (GEDCOMAccumulateMode || ExportOnlyMode)
                            {
                                _DialogService.ShowInfoMessage(@"Fenvalix has updated the ID/RIN values to match changes for one or more records in the external file.", "Data Change", OwnerWindow);
                            }
                        }
                        break;
                    case EFileInterfaceType.Fenvalix:
                    case EFileInterfaceType.TNG10:
                        return;
                    default:
                        return;
                }
                // Reached only for the file types handled above, whether or not any link changed.
                if (_ConfigService.GetOptions().PerformAutoUIDMatching) { PerformAutoUIDMatch(); }
             }
            // The flag is set even when the switch finds nothing to do, so the recheck runs once
            // until something clears bSyncLinksChecked again. The Fenvalix, TNG10 and default cases
            // return before this line, so for those types the flag stays false and later calls
            // return through the switch again.
            bSyncLinksChecked = true;

        }

        #endregion
        #region Large And Complex Methods

        /// <summary>
        /// Builds transfer rules for a partial transfer of the rows selected in the other grid,
        /// then runs it. The rule list for the root type is read by fixed positions, so reordering
        /// its entries or sub-entries changes which checkbox sets which option.
        /// </summary>
        private void PerformLimitedFenvalixTransfer()
        {
            if (_selectedOtherGridItems == null || _selectedOtherGridItems.Count == 0)
            {
                _DialogService.ShowWarningMessage(@"No records were selected to import.", "Import Operation Aborted", OwnerWindow);
                return;
            }
            _rules = new TransferRules();
            _rules.SelectingType = _rootRecordType;
            // RuleList is indexed by the enum's integer value, so the enum order and the list
            // order must match.
            _rules.RuleSet = RuleList[(int)_rootRecordType];
            _rules.ExtendSubjectsAndInfoRecs = false;
            switch (_rootRecordType)
            {
                case ESyncType.Subject:
                    // Subject and Place read the same positions: the third sub-rule of the first
                    // rule decides sources for info records, and its first sub-rule decides
                    // repositories for sources.
                    _rules.AlwaysIncludeReposForSources = _rules.RuleSet[0].SubRules[2].SubRules[0].IsChecked;
                    _rules.AlwaysIncludeSourcesForInfoRecs = _rules.RuleSet[0].SubRules[2].IsChecked;
                    _rules.AlwaysIncludeMedia = _rules.RuleSet[1].IsChecked;
                    break;
                case ESyncType.Source:
                    _rules.AlwaysIncludeReposForSources = _rules.RuleSet[0].IsChecked;
                    _rules.AlwaysIncludeSourcesForInfoRecs = true;
                    _rules.AlwaysIncludeMedia = _rules.RuleSet[1].IsChecked;
                    break;
                case ESyncType.Place:
                    _rules.AlwaysIncludeReposForSources = _rules.RuleSet[0].SubRules[2].SubRules[0].IsChecked;
                    _rules.AlwaysIncludeSourcesForInfoRecs = _rules.RuleSet[0].SubRules[2].IsChecked;
                    _rules.AlwaysIncludeMedia = _rules.RuleSet[1].IsChecked;
                    break;
                case ESyncType.Repository:
                    _rules.AlwaysIncludeReposForSources = true;
                    _rules.AlwaysIncludeSourcesForInfoRecs = true;
                    _rules.AlwaysIncludeMedia = _rules.RuleSet[1].IsChecked;
                    break;
                // Event, Family and Name roots include all related records without reading any
                // checkbox.
                case ESyncType.Event:
                    _rules.AlwaysIncludeReposForSources = true;
                    _rules.AlwaysIncludeSourcesForInfoRecs = true;
                    _rules.AlwaysIncludeMedia = true;
                    break;
                case ESyncType.Family:
                    _rules.AlwaysIncludeReposForSources = true;
                    _rules.AlwaysIncludeSourcesForInfoRecs = true;
                    _rules.AlwaysIncludeMedia = true;
                    break;
                case ESyncType.Name:
                    _rules.AlwaysIncludeReposForSources = true;
                    _rules.AlwaysIncludeSourcesForInfoRecs = true;
                    _rules.AlwaysIncludeMedia = true;
                    break;
                // Any other root type leaves without transferring.
                default:
                    return;
            }
            PerformDataTransfer(EDataTransferType.Partial);
        }

        /// <summary>
        /// Builds rules the same way as the limited transfer but for a full import, with different
        /// positions per type and sources for info records always off. Every early exit clears
        /// TransferInProgress.
        /// </summary>
        private void PerformDataImport()
        {
            if (_selectedOtherGridItems == null || _selectedOtherGridItems.Count == 0)
            {
                _DialogService.ShowWarningMessage(@"No records were selected to import.", "Import Operation Aborted", OwnerWindow);
                TransferInProgress = false;
                return;
            }
            _rules = new TransferRules();
            _rules.SelectingType = _rootRecordType;
            _rules.RuleSet = RuleList[(int)_rootRecordType];
            _rules.ExtendSubjectsAndInfoRecs = false;
            switch (_rootRecordType)
            {
                case ESyncType.Subject:
                    _rules.AlwaysIncludeReposForSources = _rules.RuleSet[0].SubRules[0].IsChecked;
                    _rules.AlwaysIncludeSourcesForInfoRecs = false;
                    _rules.AlwaysIncludeMedia = _rules.RuleSet[1].IsChecked;
                    break;
                case ESyncType.Source:
                    _rules.AlwaysIncludeReposForSources = _rules.RuleSet[1].IsChecked;
                    _rules.AlwaysIncludeSourcesForInfoRecs = false;
                    _rules.AlwaysIncludeMedia = _rules.RuleSet[2].IsChecked;
                    break;
                case ESyncType.Repository:
                    _rules.AlwaysIncludeReposForSources = true;
                    _rules.AlwaysIncludeSourcesForInfoRecs = false;
                    // The count check covers repository rule lists with a single entry; media is
                    // then off.
                    if (_rules.RuleSet.Count > 1) _rules.AlwaysIncludeMedia = _rules.RuleSet[1].IsChecked;
                    else _rules.AlwaysIncludeMedia = false;
                    break;
                default:
                    TransferInProgress = false;
                    return;
            }
            PerformDataTransfer(EDataTransferType.Import);
        }

        /// <summary>
        /// Exports the Fenvalix rows selected in the grid to the other file using the current
        /// _rules, which this method does not build. It then reloads both grids and reports the
        /// result. The steps after the try/catch clear the busy state once the try finishes or a
        /// handler runs. The early return for an empty selection skips them, but it happens before
        /// the busy state is set.
        /// </summary>
        private void PerformDataExport()
        {
            try
            {
                if (AppendBoxIsVisible)
                {
                    // Append mode is set from GEDCOMAccumulateMode only when the append box is
                    // visible; otherwise the data access keeps whatever mode it had.
                    _ExtDataService.GetExtOtherDataAccess().InAppendMode = GEDCOMAccumulateMode;
                }

                if (_selectedFenvalixGridItems == null || _selectedFenvalixGridItems.Count == 0)
                {
                    _DialogService.ShowWarningMessage(@"No records were selected to export.", "Export Operation Aborted", OwnerWindow);
                    TransferInProgress = false;
                    return;
                }

                _ExtDataService.SetupExportToExternal(_rules, _selectedFenvalixGridItems);
                LogUtil.SetupXferLog(_DataService.GetDbPath(), OtherFilename, EDataTransferType.Export);
                UpdateTransferStatus(new TransferStatusMessage { ActionText = @"Exporting data...", BarValue = 0.0d, IsVisible = true, WarningCount = 0, ErrorCount = 0 });
                IsBusy = true;
                Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage { IsBusy = true, Header = @"Processing", ForMainWindow = false });
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;
                // DoEvents lets the status bar, busy indicator and cursor update before the export
                // call runs on this thread.
                DBUtils.DoEvents();

                bool exportCompleted = _ExtDataService.DoExportToExternal(_rules, _selectedFenvalixGridItems);

                UpdateTransferStatus(new TransferStatusMessage { ActionText = @"Reloading Data for Display...", BarValue = 50.0d, IsVisible = true, WarningCount = _ExtDataService.GetWarningCount(), ErrorCount = _ExtDataService.GetErrorCount() });
                DBUtils.DoEvents();

         
                // A false result from DoExportToExternal skips every reload; only the status, log
                // and messages below run.
                if (exportCompleted)
                {
                    // reload the grids.
                    ResetFenvalixGridData ();
                    _DirtyExtData = true;
                    // The activity entry records the file name only, without its folder.
                    _DataService.AddActivity(EActivityAction.Exported, Path.GetFileName(OtherFilename), OtherFileType);

                    bool forceReread = true;
           
                        // The choice comes from the data access's ExtFileType, not OtherFileType.
                        // Types that keep key values are reread, FTBProj and XLSX keep their list,
                        // and any unlisted type rereads.
                        switch (_ExtDataService.GetExtOtherDataAccess().ExtFileType)
                        {
                            case EFileInterfaceType.Fenvalix:
                            case EFileInterfaceType.GEDCOM:
                            case EFileInterfaceType.FTMProj:
                            case EFileInterfaceType.Access:
                            case EFileInterfaceType.FTMBev:
                            case EFileInterfaceType.TNG10:
                                forceReread = true; // need to reread because we can support key values.
                                break;
                            case EFileInterfaceType.FTBProj:
                            case EFileInterfaceType.XLSX:
                                forceReread = false; // don't need to reread as the list is dynamic after import, though links may need updating.
                                break;
                            default:
                                forceReread = true;
                                break;
                        }
                    

                    UpdateTransferStatus(new TransferStatusMessage { ActionText = @"Finished.", BarValue = 100.0d, IsVisible = true, WarningCount = _ExtDataService.GetWarningCount(), ErrorCount = _ExtDataService.GetErrorCount() });
                    DBUtils.DoEvents();
                    ResetOtherGridData(forceReread);
                    // The flag is cleared so the recheck always runs after a completed export.
                    bSyncLinksChecked = false;
                    RecheckSyncLinks(); // will cause an extra refresh of the Fenvalix grid if the sync links have changed
                    MarkLinkedInOther("");
                    var items = OtherGridItemsSet;
                    OtherGridItemsSet = null;
                    OtherGridItemsSet = items;
                }
                Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage { IsBusy = false, Header = @"", ForMainWindow = false });
                System.Windows.Input.Mouse.OverrideCursor = null;

                LogUtil.EndXLog("");

                string completeMessage = "The data export was successfully completed.";
                StringBuilder summaryMessage = new StringBuilder();
                int wCount = _ExtDataService.GetWarningCount();
                int eCount = _ExtDataService.GetErrorCount();
                // A false exportCompleted with no warnings or errors is treated as a cancel. For
                // example, eCount 2 and wCount 1 give "2 errors and 1 warnings were recorded...",
                // while exportCompleted false with both counts 0 shows the cancel message instead
                // of success.
                if (!exportCompleted || wCount > 0 || eCount > 0)
                {
                    StringBuilder issueMessage = new StringBuilder();
                    if (eCount > 0)
                    {
                        issueMessage.Append(String.Format("{0} errors and {1} warnings were recorded during the export operation.", eCount.ToString(), wCount.ToString()));
                        summaryMessage.Append(@"View the log file for more specific information.  For assistance, contact Fenvalix support.");
                    }
                    else if (wCount > 0)
                    {
                        issueMessage.Append(String.Format("{0} warnings were recorded during the export operation.", wCount.ToString()));
                        summaryMessage.Append(@"View the log file for more specific information.  For assistance, contact Fenvalix support.");
                    }
                    // The extra notes for Access and FTMBev reach the user only through the
                    // completion dialog below, so they appear only when warnings or errors were
                    // counted.
                    switch (OtherFileType)
                    {
                        case EFileInterfaceType.Access:
                            if (_ExtDataService.NeedsRestoration())
                            {
                                summaryMessage.Append(Environment.NewLine);
                                summaryMessage.Append(Environment.NewLine);
                                summaryMessage.Append(@"Consider restoring your original data file.");
                            }
                            break;
                        case EFileInterfaceType.FTMBev:
                            if (!String.IsNullOrEmpty(_ExtDataService.GetFileStatusMessage()))
                            {
                                summaryMessage.Append(Environment.NewLine);
                                summaryMessage.Append(Environment.NewLine);
                                summaryMessage.Append(_ExtDataService.GetFileStatusMessage());
                            }
                            break;
                        case EFileInterfaceType.XLSX:
                            break;
                        case EFileInterfaceType.FTMProj:
                            break;
                        default:
                            break;
                    }

                    if (wCount > 0 || eCount > 0)
                    {

                        completeMessage = issueMessage.ToString();
                        _DialogService.ShowImpExpCompletionMessage(completeMessage, summaryMessage.ToString(), "", true, OwnerWindow);

                    }
                    else
                    {
                        _DialogService.ShowInfoMessage(@"The data export was cancelled.", @"Data Transfer Cancelled", OwnerWindow);
                    }
                }
                else
                {
                    _DialogService.ShowInfoMessage(completeMessage, "Data Transfer Completed", OwnerWindow);
                }

            }
            catch (AbortDTMException adtmException)
            {
                // An AbortDTMException is shown as a warning and not logged; any other exception
                // is logged and shown with its details.
                Mouse.OverrideCursor = null;
                _DialogService.ShowWarningMessage(adtmException.Message, "Operation aborted", OwnerWindow);
            }
            catch (Exception exc)
            {
                Mouse.OverrideCursor = null;
                LogUtil.LogException(exc);
                _DialogService.ShowExceptionMessage("An error occurred during the export operation.  Export was be aborted.", "Contact Fenvalix support.", exc, true, OwnerWindow);
            }
            // These steps run after success or after either handler, and they clear the cursor,
            // busy indicator, busy flag and status bar.
            Mouse.OverrideCursor = null;
            Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage { IsBusy = false, Header = @"", ForMainWindow = false });
            IsBusy = false;
            UpdateTransferStatus(new TransferStatusMessage { ActionText = @"", BarValue = 0.0d, IsVisible = false, WarningCount = 0, ErrorCount = 0 });
            DBUtils.DoEvents();
        }

        #endregion
    }
}
