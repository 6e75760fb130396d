/*
 * Implements IExtDataService with members that do no transfer work, so a caller can bind to it
 * without an open database or file. Queries return fixed values: null for services, views, records
 * and parameters, empty strings for text, 0 for counts, -1 for the sync file ID, and false for
 * checks and flags. Calls that would import, export, merge or open a database return true as
 * success. Setters and update calls return without storing anything. The constructor's assignment
 * is the only state change, so the calls can run in any order.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.ObjectModel;
using System.Windows;

namespace Fenvalix.DataService
{
    // I created this dummy Interface as an attempt to load the XITSelectionControl within a WPF design view.     Leave it just in case.
    internal class DesignExtDataService : IExtDataService
    {
        Fenvalix.Common.IFenvalixDialogService _dialogService;
        /// <summary>
        /// Stores the given dialog service as passed, with no null check, so a null argument is
        /// accepted.
        /// </summary>
        public DesignExtDataService(Fenvalix.Common.IFenvalixDialogService dialogService)
        {
            _dialogService = dialogService;
        }

        public void InitDTMConflictAction(Fenvalix.Common.EConflictAction action)
        {
        }

        /// <summary>
        /// Returns true for any file type, direction, tracking flag or path, so callers carry on as
        /// if setup succeeded.
        /// </summary>
        public bool Initialize(object sender, Fenvalix.Common.EFileInterfaceType fileType,
            bool? isExport, bool tracked, string extFilePath = "")
        {
            return true;
        }

        /// <summary>
        /// Returns null instead of a new link, so a caller that reads the result must handle null.
        /// </summary>
        public EXTERNALSYNCVM AddNewExtSyncLink(long fenvalixID, ESyncType recType, string syncUniqID, string syncID1, string syncID2 = "", string syncID3 = "", string syncID4 = "", string uid = "")
        { return null; }

        public void VerifyNeedToUpdate(ESyncType transferDataType, TransferObj transObj, long transferingID, bool isExport)
        { }

        /// <summary>
        /// The sync file ID is -1 here, not 0 or null.
        /// </summary>
        public Int64 GetSyncFileID() { return -1; }

        public void Cleanup()
        {
            return;
        }
        
        public IDataService GetExtFenvalixDataService()
        {
            return null;
        }

        public ExternalLinkModelVM GetExternalLinkModelVM()
        { return null; }

        public IDataService GetCurrentFenvalixDataService()
        { return null; }

        public IExtDataAccess GetExtOtherDataAccess()
        { return null; }

        /// <summary>
        /// The out parameter is set to an empty string before returning, because C# requires every
        /// out parameter to be assigned on each return path.
        /// </summary>
        public string GetAdvancedOptionText(EAltIDHandling altID, EFileInterfaceType extFileType, out string extDbName)
        {
            extDbName = "";
            return "";
        }

        /// <summary>
        /// No last transfer is reported, so the nullable result is null.
        /// </summary>
        public Int64? GetLastTransferExternalID()
        {
            return null;
        }

        /// <summary>
        /// Both alternate-ID getters report Sibling, which keeps design-time bindings on a valid
        /// enum value.
        /// </summary>
        public EAltIDHandling GetImportAltID()
        {
            return EAltIDHandling.Sibling;
        }

        public EAltIDHandling GetExportAltID()
        {
            return EAltIDHandling.Sibling;
        }

        public bool GetExportUIDs()
        {
            return (false);
        }

        public void SetLastTransferExternalID(string extID)
        {
        }

        public void SetImportAltID(EAltIDHandling importAltID)
        {
        }

        public void SetExportAltID(EAltIDHandling exportAltID)
        {
        }

        public void SetExportUIDs(bool exportUID)
        {
        }

        public bool FenvalixToFenvalixFullMerge()
        {
            return true;
        }

        /// <summary>
        /// Reports success without reading the rules or the selected items, the same as the full
        /// merge above.
        /// </summary>
        public bool FenvalixToFenvalixPartialMerge(TransferRules rules, ObservableCollection<Object> SelectedOtherGridItems)
        {
            return true;
        }

        public string GetExternalFilePath()
        {
            return "";
        }

        /// <summary>
        /// Reports a Fenvalix database so that design-time code takes the Fenvalix-to-Fenvalix
        /// path.
        /// </summary>
        public EFileInterfaceType GetExternalFileType()
        {
            return EFileInterfaceType.Fenvalix;
        }

        public bool GetExportOnlyMode()
        {
            return false;
        }

        public void UpdateSyncRecord(Int64 fenvalixID, ESyncType recType, DTMGridModelVM dTMGridItem, bool immediateSave = false)
        {
        }

        public CPerson GetExtFenvalixPerson(DTMGridModelVM fenvalixGridModel)
        {
            return null;
        }

        public IFenvalixDialogService GetDialogService()
        {
            return null;
        }

        public Fenvalix.Common.IConfigService GetConfigService()
        {
            return null;
        }

        public IDataService GetCurrentDataService()
        {
            return null;
        }

        public bool CreateExternalDBAccess(EFileInterfaceType atype, string filepath = "")
        {
            return true;
        }

        public void ResetTransferStructures(bool isExport, bool isNonFenvalix, object sender = null, bool ignoreFileChanges = false)
        {
            return;
        }

        /// <summary>
        /// Returns null instead of import parameters. DoImportFromExternal takes null as its
        /// default for that argument, so this result can be passed straight to it.
        /// </summary>
        public ResearchImportParameters SetupImportFromExternal(TransferRules rules, ObservableCollection<Object> SelectedOtherGridItems)
        {
            return null;
        }

        public void SetupExportToExternal(TransferRules rules, ObservableCollection<Object> SelectedFenvalixGridItems)
        {
        }

        public void UpdateResearchSourcesList(ObservableCollection<IndexedNameListItem> SourceList)
        {
        }

        /// <summary>
        /// Returns an empty string rather than origStr, so the input text is not passed through.
        /// </summary>
        public string FillTokens(string origStr, string srcName)
        {
            return "";
        }

        public bool DoImportFromExternal(TransferRules rules, ResearchImportParameters researchImportParameters = null)
        {
            return true;
        }

        public bool DoExportToExternal(TransferRules rules, ObservableCollection<Object> selectedItems)
        {
            return true;
        }

        public bool PerformExport(CSyncExport cSyncExport, bool SetAsPrimary)
        {
            return true;
        }

        public void ClearTransferLog()
        {
            return;
        }

        /// <summary>
        /// The warning count here and the error count below are both 0, so a transfer summary read
        /// from this service shows no problems.
        /// </summary>
        public int GetWarningCount()
        {
            return 0;
        }

        public string GetFileStatusMessage()
        {
            return "";
        }

        public bool NeedsRestoration() {  return false; }

        public int GetErrorCount()
        {
            return 0;
        }

        public bool AlreadyInUseCheck(ESyncType recType, DTMGridModelVM dTMGridItem)
        {
            return false;
        }

        /// <summary>
        /// Returns false for every root record type.
        /// </summary>
        public Boolean RecheckSyncLinks(ESyncType rootRecordType)
        {
            return false;
        }

        /// <summary>
        /// The default export-UID setting is false, which matches GetExportUIDs above.
        /// </summary>
        public bool GetDefaultExportUIDSetting()
        {
            return false;
        }
    }
}
