/*
 * Moves subjects, sources and repositories between the local database and an external file reached
 * through an IExtDataAccess object. CreateExternalDBAccess picks and opens that object by file
 * type. SetupImportFromExternal or SetupExportToExternal then fill the shared subject, source and
 * repository transfer lists from grid selections. DoImportFromExternal or DoExportToExternal walk
 * those lists in the order subjects, repositories, sources. Setup must run before the matching Do
 * call, because the Do methods work from the lists and the research planning flag that setup
 * leaves behind. The Update*Sync helpers record each transferred item's external link in
 * ExternalLinkModelVM.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;

using Fenvalix.AccessSupport;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using System.Windows;
using System.Windows.Input;
using System.IO;
using MEDIA = Fenvalix.Models.MEDIA;
using OWNERMEDIALINK = Fenvalix.Models.OWNERMEDIALINK;
using RESEARCHTARGETLINK = Fenvalix.DataAccess.RESEARCHTARGETLINK;
using SOURCE = Fenvalix.Models.SOURCE;

namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {

        /// <summary>
        /// Exposes the current external file access object. Assigning through the setter replaces
        /// the field directly, without the Close call that CreateExternalDBAccess makes on an
        /// earlier object.
        /// </summary>
        public IExtDataAccess ExtDBAccess 
        {
            get { return _ExtDBAccess; }
            set { _ExtDBAccess = value; } 
        }

        /// <summary>
        /// Creates File Access object based on file type
        /// </summary>
        /// <returns>true if the access object was created and opened</returns>
        public bool CreateExternalDBAccess(EFileInterfaceType atype, bool exportOnlyMode, string filepath = "")
        {
            bool retStat = false;

            // Any access object from an earlier file is closed first. A failure to close is only
            // logged, so switching to the new file still goes ahead.
            if (_ExtDBAccess != null)
            {
                try
                {
                    _ExtDBAccess.Close();
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                }
            }
            // Only the GEDCOM and FamilyTreeMakerFile types receive exportOnlyMode; the other
            // types ignore that argument. EFileInterfaceType.None leaves no access object, so the
            // method returns false for it.
            switch (atype)
            {
                case EFileInterfaceType.None:
                    _ExtDBAccess = null;
                    break;
                case EFileInterfaceType.ClzLegacyFile:
                    _ExtDBAccess = new cLegacyDataAccess(this);
                    break;
                case EFileInterfaceType.GEDCOMFile:
                    _ExtDBAccess = new cGEDCOMDataAccess(this);
                    (_ExtDBAccess as cGEDCOMDataAccess).ExportOnlyMode = exportOnlyMode;
                    break;
                case EFileInterfaceType.RootsMagicFile:
                    _ExtDBAccess = new cRMDataAccess(this);
                    break;
                case EFileInterfaceType.FamHisDBFile:
                    _ExtDBAccess = new cFHDataAccess(this);
                    break;
                case EFileInterfaceType.AncQuestFile:
                    _ExtDBAccess = new cAQDataAccess(this);
                    break;

                case EFileInterfaceType.FamilyTreeMakerFile:
                    _ExtDBAccess = new cFTMDataAccess(this);
                    (_ExtDBAccess as cFTMDataAccess).ExportOnlyMode = exportOnlyMode;
                    break;
            }

            if (_ExtDBAccess != null)
            {
                _ExtDBAccess.ExtFileType = atype;

                LogUtil.Log($"ExtDataService: Attempting to open file: {filepath} ; type: {atype.ToString()}");

                // An empty filepath counts as success without calling Open, so the object is
                // created but left unopened. With a path, the result of Open decides. For example,
                // a GEDCOM path that Open rejects makes the method return false.
                if (string.IsNullOrEmpty(filepath) || _ExtDBAccess.Open(filepath))
                    retStat = true;
            }
            // On success the date routines are initialised and the default UID export setting is
            // applied. On failure the field is cleared, so a false return never leaves an access
            // object behind.
            if (retStat)
            {
                modDateRoutines.InitPublics();
                _ExtDBAccess.ExportUIDs = GetDefaultExportUIDSetting();
            }
            else
                _ExtDBAccess = null;

            return retStat;
        }

        /// <summary>
        /// Builds export records for one owner's media. The owner's link rows are selected by
        /// ATTACHID equal to the local owner ID and ATTACHTYPE equal to the owner type, and the
        /// MEDIA row for each link is loaded. Each record carries the external owner ID so it can
        /// be matched to the external record. Returns an empty list when the owner has no links,
        /// and null after any exception, which is logged and shown to the user.
        /// </summary>
        private List<MediaRecModel> GetOwnerMediaLinks(long fenvalixOwnerID, long externalOwnerID, bool isNew, EMediaOwnerType ownerType)
        {
            try
            {
                List<MediaRecModel> mediaList = new List<MediaRecModel>();

                IEnumerable<OWNERMEDIALINK> OMLlist = GetCurrentFenvalixDataService().GetDataAccess().GetFilteredRecords<OWNERMEDIALINK>(fenvalixOwnerID, "ATTACHID", (long)ownerType, "ATTACHTYPE");

                string mediafilepath = string.Empty;

                if (OMLlist != null && OMLlist.Count() > 0)
                {
                    foreach (OWNERMEDIALINK omlrec in OMLlist)
                    {
                        MEDIA media = _dataService.GetFenvalixEntity<MEDIA>(omlrec.MEDIAID.GetValueOrDefault());
                        mediafilepath = media.FILEPATH;
                        // Paths longer than 260 characters are reported in an alert and left out
                        // without stopping the loop. Shorter paths are split by
                        // Path.GetDirectoryName into the folder part and by Path.GetFileName into
                        // the last segment. The description comes from the link row rather than
                        // the media row.
                        if (mediafilepath.Length <= 260)
                        {
                            var mm = new MediaRecModel() { Caption = media.TITLE, Description = omlrec.DESCRIPTION, ExternalID = externalOwnerID, FileName = Path.GetFileName(media.FILEPATH), FilePath = Path.GetDirectoryName(media.FILEPATH), FileRef = media.FILINGREF };
                            mediaList.Add(mm);
                        }
                        else
                            _dialogService.ShowAlertMessage("This media item's filepath is too long to export and will be skipped:" + Environment.NewLine + mediafilepath, "File path too long", null);
                    }
                }
                return mediaList;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while building list of Media Link records.", "Contact Fenvalix support.", ex.Message);
                return null;
            }
        }

        #region SetupTransferOfSelectedExport/ExtItems

        /// <summary>
        /// Fills the shared subject, source and repository transfer lists from rows selected in the
        /// external file's grid, choosing the list by rules.SelectingType. It first decides whether
        /// research planning items are imported, then optionally widens the selection with linked
        /// sources or subjects when the first rule set is checked. It returns true whenever it
        /// completes.
        /// </summary>
        public bool SetupTransferOfSelectedExtItems(TransferRules rules, ObservableCollection<Object> selectedOtherGridItems)
        {
            // Event, family and group transfers are switched off for every selection prepared
            // here; the export setup below does the same.
            _transferEvents = false;
            _transferFamilies = false;
            _transferGroups = false;

            // The research planning checkbox sits at a different place in the rule tree for each
            // selecting type. Subjects read RuleSet[0].SubRules[1], sources read
            // RuleSet[0].SubRules[0], and repositories read one level deeper. Any other type turns
            // research planning off.
            switch (rules.SelectingType)
            {
                case ESyncType.Subject:
                    _ImportResearchPlanningItems = rules.RuleSet[0].SubRules[1].IsChecked;
                    break;
                case ESyncType.Source:
                    _ImportResearchPlanningItems = rules.RuleSet[0].SubRules[0].IsChecked;
                    break;
                case ESyncType.Repository:
                    _ImportResearchPlanningItems = rules.RuleSet[0].SubRules[0].SubRules[0].IsChecked;
                    break;
                default:
                    _ImportResearchPlanningItems = false;
                    break;
            }

            LogUtil.Log(string.Format("Setup for import with research planning items: {0}, Repos: {1}, Media: {2}",
                            _ImportResearchPlanningItems.ToString(), rules.AlwaysIncludeReposForSources.ToString(), rules.AlwaysIncludeMedia.ToString()));

            double countPercent = 100.0 / selectedOtherGridItems.Count;

            if (_ImportResearchPlanningItems)
            {
                countPercent = 100.0 / selectedOtherGridItems.Count;
            }

            string setupmsg = "Getting Ready for Data Transfer...";
            double currentProgress = 0;
            // Starting the countdown at 1 makes the first item send a status message. After that
            // the countdown resets to 30 for subjects, 20 for sources or 10 for repositories. For
            // example, 100 subjects give countPercent 1.0 and messages after items 1, 31, 61 and
            // 91, at those same percentages.
            int msgcountdown = 1; // send first message

            // The wait cursor stays on while the lists are filled and is cleared just before
            // returning true.
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;

            switch (rules.SelectingType)
            {
                case ESyncType.Subject:
                    foreach (object o in selectedOtherGridItems)
                    {
                        DTMGridModelVM sm = o as DTMGridModelVM;
                        _subjectTransfers.AddObject(sm.ID, true, "", 0);
                            
                        if (rules.RuleSet[0].IsChecked)
                        {
                            ExpandExternalSubjectWithSources(rules, sm.ID, true);
                        }
                        currentProgress += countPercent;
                        if (--msgcountdown == 0)
                        {
                            msgcountdown = 30;
                            SendStatusMessage(setupmsg, currentProgress);
                        }
                    }
                    break;
                case ESyncType.Source: // Source type is selected - ignore Repo flags for now - just update repo list as appropriate AFTER sources transfer
                    foreach (object o in selectedOtherGridItems)
                    {
                        DTMGridModelVM somVM = o as DTMGridModelVM;
                        // The external source record is looked up by its ID as a string. Its title
                        // or label then names the transfer entry, and its IDAR value is stored
                        // with the entry as the repository ID.
                        var sm = _ExtDBAccess.GetSourceBySrcID(somVM.ID.ToString());
                        _sourceTransfers.AddObject(somVM.ID, true, PickSourceName(sm.SourceTitle, sm.SourceLabel), sm.IDAR);

                        if (rules.AlwaysIncludeReposForSources) // These are additional - not part of list of selected sources
                        {
                            long repoID = sm.IDAR;
                            if (repoID > 0)
                            {
                                // Repositories reached through a source pass false as the second
                                // argument, while directly selected items in this method pass
                                // true. A source whose IDAR is zero or negative adds no
                                // repository.
                                _repositoryTransfers.AddObject(repoID, false, "", 0);
                            }
                        }

                        if (rules.RuleSet[0].IsChecked)
                        {
                            ExpandExternalSourceWithSubjects(somVM.ID);
                        }
                        currentProgress += countPercent;
                        if (--msgcountdown == 0)
                        {
                            msgcountdown = 20;
                            SendStatusMessage(setupmsg, currentProgress);
                        }
                    }
                    break;
                case ESyncType.Repository:
                    foreach (object o in selectedOtherGridItems)
                    {
                        DTMGridModelVM rm = o as DTMGridModelVM;
                        _repositoryTransfers.AddObject(rm.ID, true, "", 0);

                        if (rules.RuleSet[0].IsChecked)
                        {
                            ExpandExternalRepositorywithSources(rules.RuleSet[0].SubRules[0].IsChecked, rm.ID);
                        }
                        currentProgress += countPercent;
                        if (--msgcountdown == 0)
                        {
                            msgcountdown = 10;
                            SendStatusMessage(setupmsg, currentProgress);
                        }
                    }
                    break;
            }

            Mouse.OverrideCursor = null;
            return true;
        }

        /// <summary>
        /// Export counterpart of the method above. It fills the same transfer lists from rows
        /// selected in the local grid, with the same throttled progress messages, but without
        /// research planning or expansion of subjects and sources.
        /// </summary>
        public bool SetupTransferOfSelectedExportItems(TransferRules rules, ObservableCollection<Object> selectedFenvalixGridItems)
        {
            _transferEvents = false;
            _transferFamilies = false;
            _transferGroups = false;

            double countPercent = 100.0 / selectedFenvalixGridItems.Count;

            string setupmsg = "Getting Ready for Data Transfer...";
            double currentProgress = 0;
            int msgcountdown = 1; // send first message

            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;

            switch (rules.SelectingType)
            {
                case ESyncType.Subject:
                    foreach (object o in selectedFenvalixGridItems)
                    {
                        DTMGridModelVM sm = o as DTMGridModelVM;
                        _subjectTransfers.AddObject(sm.ID, true, "", 0);
                        currentProgress += countPercent;

                        if (--msgcountdown == 0)
                        {
                            msgcountdown = 30;
                            SendStatusMessage(setupmsg, currentProgress);
                        }
                    }
                    break;
                case ESyncType.Source: // Source type is selected - ignore Repo flags for now - just update repo list as appropriate AFTER sources transfer
                    foreach (object o in selectedFenvalixGridItems)
                    {
                        DTMGridModelVM somVM = o as DTMGridModelVM;
                        var sm = GetCurrentFenvalixDataService().GetFenvalixEntity<SOURCE>(somVM.ID);
                        // The local SOURCE row supplies the name and the repository ID. A missing
                        // REPOSITORYID becomes 0, and the check below then adds no repository for
                        // it.
                        _sourceTransfers.AddObject(somVM.ID, true, PickSourceName(sm.SOURCETITLE, sm.SOURCELABEL), sm.REPOSITORYID.GetValueOrDefault());
                        if (rules.AlwaysIncludeReposForSources) // These are additional - not part of list of selected sources
                        {
                            long repoID = sm.REPOSITORYID.GetValueOrDefault();
                            if (repoID > 0)
                            {
                                _repositoryTransfers.AddObject(repoID, false, "", 0);
                            }
                        }
                        currentProgress += countPercent;

                        if (--msgcountdown == 0)
                        {
                            msgcountdown = 20;
                            SendStatusMessage(setupmsg, currentProgress);
                        }
                    }
                    break;
                case ESyncType.Repository:
                    foreach (object o in selectedFenvalixGridItems)
                    {
                        DTMGridModelVM rm = o as DTMGridModelVM;
                        _repositoryTransfers.AddObject(rm.ID, true, "", 0);
                        currentProgress += countPercent;

                        if (--msgcountdown == 0)
                        {
                            msgcountdown = 10;
                            SendStatusMessage(setupmsg, currentProgress);
                        }
                    }
                    break;
            }

            Mouse.OverrideCursor = null;
            return true;
        }

        #endregion

        #region Setup for import from External

        /// <summary>
        /// Starts an import. It reports the setup message, clears the lists left by an earlier run
        /// when IsDirty is set, marks the state dirty and fills the lists from the selection. When
        /// research planning is on, it returns parameters with blank project, objective and task
        /// text; otherwise the result only sets DoResearchPlanning to false.
        /// </summary>
        public ResearchImportParameters SetupImportFromExternal(TransferRules rules, ObservableCollection<Object> SelectedOtherGridItems)
        {
            //Setup progress bar and initial messages
            string setupmsg = "Getting Ready for Data Transfer...";
            SendStatusMessage(setupmsg, 0);

            LogUtil.Log("Beginnning Import (External data to Fenvalix)");

            // IsDirty is set again right after this check, so a second import without an export in
            // between clears the lists left by the first.
            if (IsDirty)
                ResetTransferStructures(false, true, null, false);
            IsDirty = true;

            SetupTransferOfSelectedExtItems(rules, SelectedOtherGridItems);

            if (_ImportResearchPlanningItems)
            {
                // The source and subject counts are read after the setup call, so they include
                // entries added by expansion as well as the selected rows.
                ResearchImportParameters researchParams = new ResearchImportParameters()
                {
                    DoResearchPlanning = true,
                    ProjectTitle = "",
                    ProjectPurpose = "",
                    ProjectDescription = "",
                    ProjectComment = "",
                    ObjectiveTitle = "",
                    ObjectiveObjective = "",
                    TaskTitle = "",
                    TaskDescription = "",
                    TaskComment = "",
                    SelectedCount = SelectedOtherGridItems.Count,
                    SourceCount = _sourceTransfers.GetCount(),
                    SubjectCount = _subjectTransfers.GetCount(),
                    SourceList = new ObservableCollection<IndexedNameListItem>(new List<IndexedNameListItem>()),
                    SelectedSources = new List<Object>(),
                    SourceTransfers = _sourceTransfers
                };

                // The list is filled first, and then every listed ID is copied into
                // SelectedSources, so all candidate sources start out selected.
                UpdateResearchSourcesList(researchParams.SourceList);
                foreach (IndexedNameListItem item in researchParams.SourceList)
                {
                    researchParams.SelectedSources.Add(item.ID);
                }
                return researchParams;
            }

            return new ResearchImportParameters()
            {
                DoResearchPlanning = false
            };
        }

        /// <summary>
        /// Rebuilds the given list with the sources whose transfer entry is new or needs an update.
        /// Each uses its stored name or, when that is empty, a name picked from the external
        /// record's title and label. Progress steps are sized by the whole dictionary but added
        /// only for listed entries: 4 entries with 3 listed end at 75 percent.
        /// </summary>
        public void UpdateResearchSourcesList(ObservableCollection<IndexedNameListItem> SourceList)
        {
            // Clearing first lets the caller pass the same collection again to refresh it.
            SourceList.Clear();

            if (_sourceTransfers.XferDict.Count > 0)
            {
                double countPercent = 100.0 / _sourceTransfers.XferDict.Count;
                double currentProgress = 0;
                string getsourcemsg = "Analyzing Subject-Source linkages...";

                foreach (var x in _sourceTransfers.XferDict)
                {
                    if (x.Value.IsNew || x.Value.NeedsUpdate)
                    {
                        string srcname = x.Value.SourceName;
                        var src = _ExtDBAccess.GetSourceBySrcID(x.Key.ToString());
                        if (string.IsNullOrEmpty(srcname) && src != null)
                        {
                            srcname = PickSourceName(src.SourceTitle, src.SourceLabel);
                        }

                        SourceList.Add(new IndexedNameListItem { ID = x.Key, Name = srcname });

                        currentProgress += countPercent;
                        SendStatusMessage(getsourcemsg, currentProgress);

                    }
                }
            }
        }

        #endregion

        #region DoTransfer's

        /// <summary>
        /// Runs the import prepared by SetupImportFromExternal inside one database transaction. It
        /// imports subjects, then repositories, then sources, then optionally the research project,
        /// objectives, targets and tasks. It then saves the external link model and closes the
        /// transaction with true. A null rule set or transfer list aborts with an error dialog
        /// before the transaction starts.
        /// </summary>
        public bool DoImportFromExternal(TransferRules rules, ResearchImportParameters researchImportParameters = null)
        {
            string xferMsg = "Data Transfer in progress...";
            double currentprogress = 0;
            _warningCount = 0;
            _errorCount = 0;

            SendStatusMessage(xferMsg, -1);  // clear warning indicator (if active)
            SendStatusMessage(xferMsg, 0);

            if (rules == null) // No transfers selected
            {
                LogUtil.Log("DoImportFromExternal: transferRules are invalid.");
                _dialogService.ShowErrorMessage("The setup for this import is invalid. Import is being aborted.", "Invalid Import Setup");
                return false;
            }

            if (_subjectTransfers == null)
            {
                LogUtil.Log("DoImportFromExternal: Subject transfer setup is invalid.");
                _dialogService.ShowErrorMessage("The setup of people for this import is invalid. Import is being aborted.", "Invalid Import Setup");
                return false;
            }

            if (_sourceTransfers == null)
            {
                LogUtil.Log("DoImportFromExternal: Source transfer setup is invalid.");
                _dialogService.ShowErrorMessage("The setup of sources for this import is invalid. Import is being aborted.", "Invalid Import Setup");
                return false;
            }

            if (_repositoryTransfers == null)
            {
                LogUtil.Log("DoImportFromExternal: Repository transfer setup is invalid.");
                _dialogService.ShowErrorMessage("The setup of repositories for this import is invalid. Import is being aborted.", "Invalid Import Setup");
                return false;
            }

            // The transaction begins only after every check above has passed, so those early
            // returns leave no transaction open.
            _dataService.GetDataAccess().BeginTransaction();

            int subjcount = _subjectTransfers.GetCount();
            int srccount = _sourceTransfers.GetCount();
            int repcount = _repositoryTransfers.GetCount();

            int researchcount = 0;
            if (_ImportResearchPlanningItems)
                researchcount = 1; // 1 research task if all goes well...

            // Each transferred item is one progress step. For example, 5 subjects, 2 repositories,
            // 3 sources and research planning give 11 steps of about 9.09 percent. Progress is
            // then 45.45 after subjects, 63.64 after repositories, 90.91 after sources and 100
            // after research.
            int totalcount = subjcount + srccount + repcount + researchcount;

            // With nothing to transfer, the step stays 0 instead of dividing by zero.
            double countpercent = 0.0F;
            if (totalcount > 0)
                countpercent = 100.0 / totalcount;

            // Each failing step closes the open transaction with false instead of true, counts one
            // error, clears the progress bar and returns false, so later steps and the link save
            // never run.
            if (!DoSubjectsImport(currentprogress, countpercent, rules.AlwaysIncludeMedia))
            {
                SQLiteDataAccess database = _dataService.GetDataAccess();
                if (database != null)
                    database.CloseTransaction(false);
                _errorCount += 1;
                SendStatusMessage(xferMsg, -1);  // clear progress bar
                return false;
            }
            currentprogress += (countpercent * subjcount);

            if (!DoRepositoriesImport(currentprogress, countpercent, rules.AlwaysIncludeMedia))
            {
                SQLiteDataAccess database = _dataService.GetDataAccess();
                if (database != null)
                    database.CloseTransaction(false);
                _errorCount += 1;
                SendStatusMessage(xferMsg, -1);  // clear progress bar
                return false;
            }
            // Progress advances by the repository count before the source count, matching the
            // order in which the steps run rather than the order the counts were taken.
            currentprogress += (countpercent * repcount);

            if (!DoSourcesImport(rules, currentprogress, countpercent))
            {
                SQLiteDataAccess database = _dataService.GetDataAccess();
                if (database != null)
                    database.CloseTransaction(false);
                _errorCount += 1;
                SendStatusMessage(xferMsg, -1);  // clear progress bar
                return false;
            }
            currentprogress += (countpercent * srccount);

            // Research items are built only when planning was chosen during setup and parameters
            // were supplied. A project that cannot be created (null ID) skips all of them without
            // failing the import. Each selected source ID is looked up in the source transfer
            // dictionary.
            if (_ImportResearchPlanningItems && researchImportParameters != null)
            {
                long? projectID = SetupProjectForExternalImport(researchImportParameters);
                if (projectID != null)
                {
                    if (researchImportParameters.SelectedSources != null)
                    {
                        foreach (long sourceId in researchImportParameters.SelectedSources)
                        {
                            TransferObj srcObj = _sourceTransfers.XferDict[sourceId];

                            // Per source, an objective is created under the project. Only when
                            // that succeeds are its research targets created, turned into a search
                            // string and used with the source to create a task.
                            long? objectiveID = SetupResearchObjectiveForExternalImport(srcObj, (long)projectID, researchImportParameters);
                            // A Task exists for each "objective" generated by Source Xfer
                            if (objectiveID != null)
                            {
                                List<RESEARCHTARGETLINK> RTLs = SetupResearchTargetForExternalImport((long)objectiveID, srcObj, researchImportParameters);

                                string searchparams = SetupSearchParamsStr(RTLs);

                                // The task is told whether the source's AdditionalID is a key in
                                // the repository transfer dictionary.
                                long? taskID = SetupResearchTaskForExternalImport((long)objectiveID, srcObj, _repositoryTransfers.XferDict.ContainsKey(srcObj.AdditionalID), researchImportParameters, searchparams);
                            }
                        }
                    }
                }
            }
            // researchcount is 1 whenever planning is on, so this step is added even when no
            // project was created.
            currentprogress += (countpercent * researchcount);

            // The link records collected during the steps are written before the commit, so they
            // belong to the same transaction as the imported rows.
            _dataService.SaveExternalLinkModel(ExternalLinkModelVM);

            currentprogress += 10; // TO give us time to finish up...
            SendStatusMessage(xferMsg, currentprogress);
            _dataService.GetDataAccess().CloseTransaction(true);

            SendStatusMessage(xferMsg, -1); // That's all folks.
            LogUtil.XLog("Completing External to Fenvalix Import Transfer");

            // These strings are broadcast through the DevExpress Messenger only after a successful
            // commit, since every failure path returns earlier.
            Messenger.Default.Send("REFRESH THE EXTERNAL FILES LIST");
            Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
            Messenger.Default.Send("REFRESH THE SUBJECTS LIST");
            Messenger.Default.Send("REFRESH THE SOURCES LIST");
            Messenger.Default.Send("REFRESH THE REPOSITORIES LIST");
            Messenger.Default.Send("REFRESH THE PROJECTS LIST");
            Messenger.Default.Send("REFRESH THE OBJECTIVES LIST");
            Messenger.Default.Send("REFRESH THE TASKS LIST");

            return true;
        }



        /// <summary>
        /// Prepares an export. Unlike import, it always resets the transfer lists, passing true as
        /// the first argument, then marks the state dirty and fills the lists from the local
        /// selection. DoExportToExternal must follow for anything to be written.
        /// </summary>
        public void SetupExportToExternal(TransferRules rules, ObservableCollection<Object> SelectedFenvalixGridItems)
        {
            //Setup progress bar and initial messages
            string setupmsg = "Getting Ready for Data Transfer...";
            double currentprogress = 0;
            SendStatusMessage(setupmsg, currentprogress);

            LogUtil.Log("Beginnning Export (Fenvalix to external data file)");

            ResetTransferStructures(true, true, null, false);
            IsDirty = true;

            SetupTransferOfSelectedExportItems(rules, SelectedFenvalixGridItems);
        }

        /// <summary>
        /// Writes the prepared lists to the external file in the same order as import (subjects,
        /// repositories, sources), then calls FlushOutput. No database transaction wraps the export
        /// steps. One is opened afterwards to save the external link model, and only when the flush
        /// succeeded. The refresh messages are sent either way, and the flush result is returned.
        /// </summary>
        public bool DoExportToExternal(TransferRules rules, ObservableCollection<Object> SelectedFenvalixGridItems)
        {
            string xferMsg = "Data Transfer in progress...";
            double currentprogress = 0;
            _warningCount = 0;
            _errorCount = 0;
            _finalFileStatusMessage = "";
            _needsRestoration = false;

            SendStatusMessage(xferMsg, -1);
            SendStatusMessage(xferMsg, 0);

            bool retStat = true;

            int subjcount = _subjectTransfers.GetCount();
            int srccount = _sourceTransfers.GetCount();
            int repcount = _repositoryTransfers.GetCount();
            // Export mode is set on all three lists after their counts are taken and before any
            // step runs.
            _subjectTransfers.IsExportMode = true;
            _sourceTransfers.IsExportMode = true;
            _repositoryTransfers.IsExportMode = true;

            int totalcount = subjcount + srccount + repcount;

            double countpercent = 0.0F;
            if (totalcount > 0)
                countpercent = 100.0 / totalcount;

            // A failed subject export stops the run before repositories and sources are touched,
            // and the link model is not saved.
            if (!DoSubjectsExport(currentprogress, countpercent))
            {
                _errorCount += 1;
                SendStatusMessage(xferMsg, -1);  // clear progress bar
                return false;
            }
            currentprogress += (countpercent * subjcount);

            int returnStatus;
            if (!DoRepositoriesExport(currentprogress, countpercent, rules, out returnStatus))
            {
                if (returnStatus != -99) // Aborted by user clicking Cancel - not an error.
                    _errorCount += 1;
                SendStatusMessage(xferMsg, -1);  // clear progress bar
                return false;
            }
            currentprogress += (countpercent * repcount);

            if (!DoSourcesExport(rules, currentprogress, countpercent, out returnStatus))
            {
                if (returnStatus != -99) // Aborted by user clicking Cancel - not an error.
                    _errorCount += 1;
                SendStatusMessage(xferMsg, -1);  // clear progress bar
                return false;
            }
            currentprogress += (countpercent * srccount);

            // The flush result decides whether the link model is saved and is also the value the
            // method returns.
            retStat = _ExtDBAccess.FlushOutput();

            if (retStat == true)
            {
                Mouse.OverrideCursor = null;

                // Only RootsMagicFile and AncQuestFile ask the user anything after the flush. If
                // the user agrees, UpdateExternalLinks runs under a wait cursor. All other types
                // pass through unchanged.
                switch (_fileType)
                {
                    case EFileInterfaceType.ClzLegacyFile:
                        break;
                    case EFileInterfaceType.GEDCOMFile:
                        break;
                    case EFileInterfaceType.RootsMagicFile:
                        // Ask user if we should display status and resave?
                        if (_dialogService.ShowRootsMagicExportStatus("The GEDCOM export completed.", _ExtDBAccess.OutputFilePath))
                        {
                            Mouse.OverrideCursor = Cursors.Wait;
                            UpdateExternalLinks(rules);
                            Mouse.OverrideCursor = null;
                        }
                        break;
                    case EFileInterfaceType.FamHisDBFile:
                        break;
                    case EFileInterfaceType.AncQuestFile:
                        // Ask user if file should be opened for linkage...
                        if (_dialogService.ShowAncQuestExportStatus("The GEDCOM export completed.", _ExtDBAccess.OutputFilePath))
                        {
                            Mouse.OverrideCursor = Cursors.Wait;
                            UpdateExternalLinks(rules);
                            Mouse.OverrideCursor = null;
                        }
                        break;

                    case EFileInterfaceType.FamilyTreeMakerFile:
                        break;
                    default:
                        break;
                }

                Mouse.OverrideCursor = Cursors.Wait;

                // In export-only mode the link record takes the access object's FilePath when it
                // has no sync path yet. DeleteOverwrittenLink then runs with that path and this
                // link's SYNCFILEID, and that ID becomes the last transferred external ID.
                if (_exportOnlyMode)
                {
                    if (string.IsNullOrEmpty(ExternalLinkModelVM.ExternalFile.SYNCFILEPATH))
                        ExternalLinkModelVM.ExternalFile.SYNCFILEPATH = _ExtDBAccess.FilePath;

                    DeleteOverwrittenLink(ExternalLinkModelVM.ExternalFile.SYNCFILEPATH, ExternalLinkModelVM.ExternalFile.SYNCFILEID);

                    SetLastTransferExternalID(ExternalLinkModelVM.ExternalFile.SYNCFILEID.ToString());
                }

                // The link model is saved in its own short transaction, which is committed with
                // true.
                _dataService.GetDataAccess().BeginTransaction();

                _dataService.SaveExternalLinkModel(ExternalLinkModelVM);

                currentprogress += 10; // TO give us time to finish up...
                SendStatusMessage(xferMsg, currentprogress);
                _dataService.GetDataAccess().CloseTransaction(true);


            }

            SendStatusMessage(xferMsg, -1); // That's all folks.
            LogUtil.XLog("Completing Fenvalix to External Export Transfer");


            Messenger.Default.Send("REFRESH THE EXTERNAL FILES LIST");
            Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
            Messenger.Default.Send("REFRESH THE SUBJECTS LIST");
            Messenger.Default.Send("REFRESH THE SOURCES LIST");
            Messenger.Default.Send("REFRESH THE REPOSITORIES LIST");
            return retStat;
        }

        #endregion


        #region UpdateXferObjectsID's

        /// <summary>
        /// Records the external link for one transferred subject. A new entry that needs no update
        /// gets a freshly added sync link, which is stored back on the subject transfer list
        /// against the local ID. Any other entry updates the existing link in ExternalLinkModelVM
        /// with the given IDs.
        /// </summary>
        private void UpdateSubjectSync(TransferObj clzObj, long fenvalixID, string linkedID, string uniqueID, string UIDlist, string refNo = "", string AFN = "", string FSID = "")
        {
            // Fill in to reflect possibility of there being no linked id, but there is a UID
            if (string.IsNullOrEmpty(linkedID))
            {
                // For example, an empty linkedID with uniqueID "12" becomes "?". When both UID
                // values are empty, linkedID stays empty.
                if (!string.IsNullOrEmpty(uniqueID) || !string.IsNullOrEmpty(UIDlist))
                {
                    linkedID = "?"; // We have a UID, but no link - indicates unpopulated database record... so we like "?" rather than ""
                }
            }

            if (clzObj.IsNew && !clzObj.NeedsUpdate) // It's new => no needed updates either
            {
                LogUtil.Log("DIAG: XferOutSubj  new/not needsupdate");
                _subjectTransfers.UpdateID(fenvalixID, AddNewExtSyncLink(fenvalixID, ESyncType.Subject, uniqueID, linkedID, refNo, AFN, FSID, UIDlist));
            }
            else
                _dataService.UpdateExternalLinkInList(ExternalLinkModelVM, fenvalixID, ESyncType.Subject, uniqueID, linkedID, refNo, AFN, FSID, UIDlist);
        }

        /// <summary>
        /// Follows the subject pattern for sources, with the external ID held as a number where a
        /// negative value means there is none. Example: extID 42 stores UID "42" and linked ID
        /// "42", while extID -1 stores an empty UID and linked ID "?". The update branch passes the
        /// linked text for both values, so a negative ID updates both to "?".
        /// </summary>
        private void UpdateSourceSync(TransferObj clzObj, long fenvalixID, long extID, string srcLabel)
        {
            if (clzObj.IsNew && !clzObj.NeedsUpdate) // It's new => no needed updates either
            {
                string sextID = extID < 0 ? "?" : extID.ToString();
                string uid = extID < 0 ? "" : extID.ToString();  // be sure to put something with which to be found later
                EXTERNALSYNCVM elink = AddNewExtSyncLink(fenvalixID, ESyncType.Source, uid, sextID);
                elink.NameValue = srcLabel; // Can't do this in _Add method because PropChanged event still not set up
                _sourceTransfers.UpdateID(fenvalixID, elink);
            }
            else
            {
                string sextID = extID < 0 ? "?" : extID.ToString();
                _dataService.UpdateExternalLinkInList(ExternalLinkModelVM, fenvalixID, ESyncType.Source, sextID, sextID);
            }
        }

        /// <summary>
        /// Repository variant of the sync helpers. Unlike subjects and sources, it tests only
        /// IsNew, so a new entry that also needs an update still gets a fresh link. Negative idar
        /// values are handled as in UpdateSourceSync, and AddrName becomes the new link's name
        /// value.
        /// </summary>
        private void UpdateRepositorySync(TransferObj clzObj, long fenvalixID, long idar, string AddrName)
        {
            if (clzObj.IsNew)
            {
                string sidar = idar < 0 ? "?" : idar.ToString();
                string uid = idar < 0 ? "" : idar.ToString();  // be sure to put something with which to be found later

                EXTERNALSYNCVM elink = AddNewExtSyncLink(fenvalixID, ESyncType.Repository, uid, sidar);
                elink.NameValue = AddrName; // Can't do this in _Add method because PropChanged event still not set up
                _repositoryTransfers.UpdateID(fenvalixID, elink);
            }
            else
            {
                string sidar = idar < 0 ? "?" : idar.ToString();
                _dataService.UpdateExternalLinkInList(ExternalLinkModelVM, fenvalixID, ESyncType.Repository, sidar, sidar);
            }
        }

        #endregion

    }
}
