using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;
using System.Windows;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Index of transfer candidates for one record type. Keys are Fenvalix IDs on export and
    /// external record IDs on import; CurrentID always holds the ID on the other side of the
    /// transfer.
    /// </summary>
    public class FenvalixTransferObjects
    {
        IExtDataService _ExtDataService;

        /// <summary>
        /// Seeds XferDict from the existing sync links. When a key is linked more than once, the
        /// first link in the collection is kept, the later ones are dropped, and one warning is
        /// shown after the loop.
        /// </summary>
        /// <summary>
        /// An empty set, used until the transfer builds the real one.
        /// </summary>
        public FenvalixTransferObjects()
        {
            XferDict = new Dictionary<long, TransferObj>();
        }

        public FenvalixTransferObjects(ESyncType transferDataType, ChangeTrackingCollection<EXTERNALSYNCVM> extSyncVMs, bool isExport, Boolean forSubjects, IExtDataService extDataService)
        {
            _ExtDataService = extDataService;
            TransferDataType = transferDataType;

            XferDict = new Dictionary<long, TransferObj>();
            IsExportMode = isExport;
            // Stays true unless a caller sets it false; AddObject only runs VerifyNeedToUpdate
            // while this is true.
            IsDTMgrUse = true;  //default, but overridden in the list constructors for the import case.

            bool dupLinks = false;

            foreach (EXTERNALSYNCVM vm in extSyncVMs)
            {
                long syncID;
                // A numeric SYNCID1 means the link is complete. Any other value ("?", empty or
                // text) takes one of the branches below.
                if (long.TryParse(vm.SYNCID1, out syncID))
                {
                    // Fenvalix Export to Other file case - syncID1 contains ClooSyncID 
                    if (IsExportMode == true)
                    {
                        // Note that in some cases, an external Sync ID may correspond to more than one Fenvalix record.  In this case, update the item needed to link to the record most recently updated (the latest in the EXTERNALSYNC table)
                        // NOTE2: I believe Import cases will always have a unique CLOOZID, but Export cases might have more than one external item corresponding to the same FENVALIX ID or vice versa.
                        if (!XferDict.ContainsKey(vm.CLOOZID))
                            XferDict.Add(vm.CLOOZID, new TransferObj { CurrentID = syncID, IsNew = false, IsSelected = false, NeedsUpdate = false, WasSaved = false, UniqueID = vm.SYNCUNIQUEID ?? String.Empty, UIDList = vm.UIDLIST ?? String.Empty, FSFTID = vm.SYNCID4 ?? String.Empty, SubjectFSFTID = string.Empty, SubjectUIDList = string.Empty, DateSyncLastUpdated = vm.UPDATEDDATE});
                        else
                            dupLinks = true; 
                    }

                    // Fenvalix Import from Other file case - syncID1 contains ClooRecordID
                    else
                    {
                        // Note that an external Sync ID should never correspond to more than one Fenvalix record.
                        if (syncID > 0)
                        {
                            // Zero and negative external IDs are skipped on import, so such links
                            // never get an entry.
                            if (!XferDict.ContainsKey(syncID))
                                XferDict.Add(syncID, new TransferObj { CurrentID = vm.CLOOZID, IsNew = false, IsSelected = false, NeedsUpdate = false, WasSaved = false, UniqueID = vm.SYNCUNIQUEID ?? String.Empty, UIDList = vm.UIDLIST ?? String.Empty, FSFTID = vm.SYNCID4 ?? String.Empty, SubjectFSFTID = string.Empty, SubjectUIDList = string.Empty, DateSyncLastUpdated = vm.UPDATEDDATE });
                            else
                                dupLinks = true;
                        }
                    }
                }

                else if (vm.SYNCID1 == "?")
                {
                    // Fenvalix Export to Other File when Other File does not know about the Fenvalix record (Import from Fenvalix into Other needed)
                    // We'll use "CLOOZID" (arbitrary) for the key and merely indicate that this ID does not exist in the playback df (it'll be created upon save from the xportimport module)
                    if (IsExportMode == true)
                    {
                        // On export, "?" means the external file has no record yet. The entry gets
                        // CurrentID -1 and NeedsUpdate true, so GetCount counts it even though
                        // IsNew is false.
                        if (!XferDict.ContainsKey(vm.CLOOZID))
                        {
                            XferDict.Add(vm.CLOOZID, new TransferObj { CurrentID = -1, IsNew = false, IsSelected = false, NeedsUpdate = true, WasSaved = false, UniqueID = vm.SYNCUNIQUEID ?? String.Empty, UIDList = vm.UIDLIST ?? String.Empty, FSFTID = vm.SYNCID4 ?? String.Empty, SubjectFSFTID = string.Empty, SubjectUIDList = string.Empty, DateSyncLastUpdated = vm.UPDATEDDATE});
                        } else dupLinks = true;
                    }
                }
                /* New check for when the write of SYNCID1 failed */
                else if (String.IsNullOrEmpty(vm.SYNCID1) && !String.IsNullOrEmpty(vm.SYNCUNIQUEID) )
                {
                    // Marks a link that has a unique ID but lost its SYNCID1 as pending. This only
                    // changes the view model; no entry is added during this pass.
                    vm.SYNCID1 = "?";
                }
            }

            // Only person, source and repository links produce the warning. Duplicates of any
            // other type are dropped without notice.
            if (dupLinks)
            {
                string attributetype = "";
                switch (transferDataType)
                {
                    case ESyncType.Person: attributetype = "subject"; break;
                    case ESyncType.Source: attributetype = "source"; break;
                    case ESyncType.Repository: attributetype = "repository"; break;
                    default: break;
                }
                if (!String.IsNullOrEmpty(attributetype))
                    _ExtDataService.GetDialogService().ShowWarningMessage("Warning:  More than one " + attributetype + " in Fenvalix is linked to the same external record." + Environment.NewLine + "Check for duplicate Fenvalix record links in Data Transfer Manager.",
                        "Duplicate Links to External File", null);
            }
        }

        /* Contains a dictionary of Transfer Objects stored as XferDict.  Values contain the following:
         *  CurrentID       - ID of the corresponding record on the other side of the transfer, -1 if there is none yet.
         *  IsNew           - true if this row is new with respect to the external data file.
         *  IsSelected      - true if this row in the XferGrid data set was selected as a transfer candidate.
         *  NeedsUpdate     - true if the row has a corresponding record that needs updating.
         *  SourceName      - combination of Citation number and Source template citation even if the preferredcitation is set to false (If false should show source.title)
         *  AdditionalID    - Additional ID can store id of another entity in Fenvalix - currently used to store the Repos ID of a selected source
         */
        public TransferObj AddObject(long trfrID, bool initialSelection = false, string nameText = "", long addtlID = 0)
        {
            TransferObj returnObj;
            // A key seen for the first time is new. The default AdditionalID of 0 means "none", so
            // a later call can still fill it in.
            if (!XferDict.ContainsKey(trfrID))
            {
                // New record has CurrentID of -1, is selected per initial selection, doesn't need update (can't update a new record) and was "verified" so it doesn't need to be verified again later.
                returnObj = new TransferObj { CurrentID = -1, IsNew = true, IsSelected = initialSelection, NeedsUpdate = false, DateSyncLastUpdated = DateTime.UtcNow, WasVerified = true, SourceName = nameText, AdditionalID = addtlID };
                XferDict.Add(trfrID, returnObj);

            }
            else
            {
                returnObj = XferDict[trfrID];
                // The OR keeps a selection once it is made, so a later call with initialSelection
                // false never clears it.
                returnObj.IsSelected = XferDict[trfrID].IsSelected | initialSelection;  // Once a record is selected it stays selected.
                if (String.IsNullOrEmpty(returnObj.SourceName) == true)                  // The XferDict entry might have come from the Export rec list.  In that case.
                    returnObj.SourceName = nameText;                                    //    make sure the SourceName is written by this.
                if (returnObj.AdditionalID == 0)
                    returnObj.AdditionalID = addtlID;
                // This is recomputed on every call. An entry with CurrentID -1 (including the "?"
                // export case) is left with NeedsUpdate false here.
                returnObj.NeedsUpdate = (returnObj.CurrentID > 0);

                //  If this transfer object wasn't verified, and we can verify it (such as if DTM Verification has not been run yet), verify it now!
                if (!returnObj.WasVerified && IsDTMgrUse)
                {
                    _ExtDataService.VerifyNeedToUpdate(TransferDataType, returnObj, trfrID, IsExportMode);
                }
            }
            return returnObj;
        }

        /// <summary>
        /// Throws KeyNotFoundException if trfrID was never added, so AddObject must run first for
        /// that key.
        /// </summary>
        public void UpdateID(long trfrID, EXTERNALSYNCVM extSyncVM = null)
        {
            TransferObj transferObj = XferDict[trfrID];
            transferObj.NeedsUpdate = (!transferObj.IsNew);
            if (extSyncVM != null) // This happens when we are exporting from Fenvalix to another datafile
            {
                if (IsExportMode)
                {
                    // A unique ID longer than 31 characters is logged and then skipped, which
                    // leaves CurrentID unchanged. NeedsUpdate has already been set above.
                    if (extSyncVM.SYNCUNIQUEID != null && extSyncVM.SYNCUNIQUEID.Length > 31)
                    {
                        LogUtil.Log("DIAGL TrasnferobjectModel Update syncUniqueid=" + extSyncVM.SYNCUNIQUEID + "  currentid " + transferObj.CurrentID.ToString(), ELogPriority.Information, null);
                        return;
                    }
                    long syncID;
                    // A unique ID that is not a number also leaves CurrentID unchanged.
                    if (long.TryParse(extSyncVM.SYNCUNIQUEID, out syncID))
                        transferObj.CurrentID = syncID;
                }
                else transferObj.CurrentID = extSyncVM.CLOOZID;
            }
        }

        /// <summary>
        /// Convenience accessor to check if a given record that is to be transferred is either an external record that is not already known
        /// to Fenvalix, or a record from Fenvalix that has been updated since its last known transfer to a primary external data file in this program instance
        /// </summary>
        /// <param name="trfrID"></param>
        /// <returns></returns>
        public bool IsNew(long trfrID)
        {
            // A key that is not in the dictionary counts as not new rather than throwing.
            return (XferDict.ContainsKey(trfrID) && XferDict[trfrID].IsNew);
        }

        // See comments in IsNew - they apply here as well
        public bool IsSelected(long trfrID)
        {
            return (XferDict.ContainsKey(trfrID) && XferDict[trfrID].IsSelected);
        }

        /// <summary>
        /// Returns null when the key is absent, and -1 when the entry exists but is not linked yet.
        /// </summary>
        public long? GetCurrentID(long trfrID)
        {
            if (XferDict.ContainsKey(trfrID))
                return XferDict[trfrID].CurrentID;
            return null;
        }

        // Called by GetNumRecordsToBeTransferred() in Operations layer 
        public int GetCount()
        {
            // Counts the entries that will be written: new ones plus existing ones that need an
            // update. Entries that are only selected are not counted.
            int retVal = 0;

            foreach (KeyValuePair<long, TransferObj> kvp in XferDict)
            {
                if (kvp.Value.IsNew || kvp.Value.NeedsUpdate)
                {
                    retVal++;
                }
            }
            return retVal;
        }

        public Dictionary<long, TransferObj> XferDict { get; set; }
        public ESyncType TransferDataType { get; set; }
        /// <summary>
        /// Nothing in this class reads or writes NewCount, so GetCount is the live figure.
        /// </summary>
        public int NewCount { get; set; }
        public bool IsExportMode { get; set; }
        
        /* This flag indicates whether or not the xfer object portion has been done properly */
        public bool IsDTMgrUse { get; set; }
    }

}
