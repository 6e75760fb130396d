/*
 * Runs the data transfer screen's commands: closing it, importing from and exporting to an
 * external file, UID matching and vitals updates, and showing record details alone or side by
 * side. Import and export share TransferInProgress as a reentry guard and call InvalidateCommands
 * afterwards so each Can predicate is checked again. Export first prunes and reads the checked
 * rule tree for the root record type into a new TransferRules, then settles an output path, and
 * only then calls PerformDataExport. The detail commands fill separate left (external) and right
 * (Fenvalix) field sets through SetupLeftDetails and SetupRightDetails. The comparison command
 * also keeps the chosen pair in _otherCompareSelection and _fenvalixCompareSelection while its
 * modal view is open, and clears them once it closes.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
    public partial class DataTransferMgrViewModel : FenvalixPanelViewModel
    {
        #region Handle Close Command

        /// <summary>
        /// Saves the grid column layout and any pending link data, then sends the close message;
        /// the message goes out only after both save calls have returned.
        /// </summary>
        private void ExecuteCloseCommand()
        {
            // Runs before the save that passes _CustomIDColumns, so whatever it gathers from the
            // grid is included under the DTM_FENVALIX_GRID key.
            ExtractColumnDetails();
            _DataService.SaveCustomColumnSettings(_CustomIDColumns, Constants.DTM_FENVALIX_GRID);

            // Do a final save of external file info if there was a UID change.
            if (CanSaveExtLinksCommand())
            {
                // The activity entry takes only the file name part of OtherFilename; for example
                // C:\Trees\family.ged is recorded as family.ged.
                _DataService.AddActivity(EActivityAction.Opened, System.IO.Path.GetFileName(OtherFilename), OtherFileType);
                ExecuteSaveExtLinksCommand();
            }
            // Sent last, so the close request follows the column and link saves.
            Messenger.Default.Send("CLOSE DTM SCREEN");
        }

        #endregion

        #region Handle Import Command

        /// <summary>
        /// Import needs a non-Fenvalix external type, at least one external grid item, a mode that
        /// is not export-only, and no transfer running; a null or empty _otherGridItemsSet disables
        /// it.
        /// </summary>
        private bool CanImportCommand()
        {
            return _otherType != EFileInterfaceType.Fenvalix &&
                   _otherGridItemsSet != null && _otherGridItemsSet.Count > 0 &&
                   !ExportOnlyMode && !TransferInProgress;
        }

        /// <summary>
        /// Guards against reentry, sets up conflict state for import and runs it; this method
        /// clears TransferInProgress only in its exception handler.
        /// </summary>
        private void ExecuteImportCommand()
        {
            if (TransferInProgress)
                return;

            // Set before any work, so a second call while the import runs returns at the check
            // above.
            TransferInProgress = true;

            try
            {
                // Called with false here, while the export path passes true.
                InitConflictProperties(false);
                // Rechecks the external type; with a Fenvalix external file nothing is imported,
                // but the method still logs the finish and refreshes commands.
                if (_otherType != EFileInterfaceType.Fenvalix)
                    PerformDataImport();
            }
            catch (Exception ex)
            {
                // A failure is logged and shown with its exception, and the flag is cleared so the
                // transfer commands can be enabled again.
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred during the import operation.  Import will be aborted.", "Contact Fenvalix support.", ex, true, OwnerWindow);
                TransferInProgress = false;
            }

            // Reached on both the success and the failure path, because the handler does not
            // return.
            LogUtil.EndXLog("Import command finished.");

            // Re-evaluates command availability after the flag may have changed.
            InvalidateCommands();
        }

        #endregion

        #region Handle Export Command

        /// <summary>
        /// Export needs a non-Fenvalix external type, at least one Fenvalix grid item and no
        /// transfer running; unlike import, it is allowed in export-only mode.
        /// </summary>
        private bool CanExportCommand()
        {
            return _otherType != EFileInterfaceType.Fenvalix &&
                   _fenvalixGridItemsSet != null && _fenvalixGridItemsSet.Count > 0 &&
                   !TransferInProgress;
        }

        /// <summary>
        /// Runs in stages: a GEDCOM source/repository precheck, pruning of the top rules outside
        /// export-only mode, building TransferRules from the rule tree, settling the output path,
        /// an optional backup prompt, then PerformDataExport. Each early return clears
        /// TransferInProgress itself, and the normal and exception paths clear it at the end.
        /// </summary>
        private void ExecuteExportCommand()
        {
            if (TransferInProgress)
                return;

            // Set before any dialog or rule change, so a second call during the export returns at
            // the check above.
            TransferInProgress = true;

            try
            {
                // For a GEDCOM target whose root type is Source or Repository, the export is
                // refused unless it is export-only and at least one person has already been
                // exported, as the message shown explains.
                if (OtherFileType == EFileInterfaceType.GEDCOM &&
                    (_rootRecordType == ESyncType.Source || _rootRecordType == ESyncType.Repository))
                {
                    // Example: in export-only mode with GetPeopleExportedCount returning 3 the
                    // check passes; with 0, or in any mode that is not export-only, the message is
                    // shown and the export stops.
                    if ((!ExportOnlyMode) || (_ExtDataService.GetExtOtherDataAccess().GetPeopleExportedCount() == 0))
                    {
                        _DialogService.ShowInfoMessage("Family Tree Maker only accepts GEDCOM imports containing at least one person." +
                                                        Environment.NewLine + Environment.NewLine +
                                                        "Export people first or consider exporting an information record instead which includes people and sources/repositories.",
                                                       "Export Sources", OwnerWindow);
                        TransferInProgress = false;
                        return;
                    }
                }
                // Indexed by the numeric value of _rootRecordType; the RuleSet assignment below
                // reads the same RuleList entry.
                ObservableCollection<RecordRule> rulesRef = RuleList[(int)_rootRecordType];
                // Holds the Person repository sub-rule's checked state from before it is cleared,
                // because the include flags below still need it.
                bool personReposChecked = false;

                // Outside export-only mode, fixed positions of the tree are forced unchecked
                // before the rules go to TransferRules; the indexes assume each root type's rule
                // tree layout.
                if (!ExportOnlyMode)
                {
                    switch (_rootRecordType)
                    {
                        case ESyncType.Person:
                            // Read first, because the next lines clear this same sub-rule.
                            personReposChecked = rulesRef[0].SubRules[0].IsChecked;
                            // Person clears the first rule and its first two sub-rules.
                            rulesRef[0].IsChecked = false;
                            rulesRef[0].SubRules[0].IsChecked = false;
                            rulesRef[0].SubRules[1].IsChecked = false;
                            break;
                        case ESyncType.Source:
                            // Source clears the first rule and its first sub-rule only.
                            rulesRef[0].IsChecked = false;
                            rulesRef[0].SubRules[0].IsChecked = false;
                            break;
                        case ESyncType.Repository:
                            // Repository clears three levels: the first rule, its first sub-rule
                            // and that sub-rule's first child.
                            rulesRef[0].IsChecked = false;
                            rulesRef[0].SubRules[0].IsChecked = false;
                            rulesRef[0].SubRules[0].SubRules[0].IsChecked = false;
                            break;
                    }
                    // Tells bindings to re-read RuleItems so the cleared checkboxes show before
                    // the export begins.
                    RaisePropertyChanged("RuleItems");
                    DBUtils.DoEvents();
                }

                // A new TransferRules is built for each export, so no flags from an earlier run
                // carry over; ExtendSubjectsAndInfoRecs is always false here.
                _rules = new TransferRules();
                _rules.SelectingType = _rootRecordType;
                _rules.RuleSet = RuleList[(int)_rootRecordType];
                _rules.ExtendSubjectsAndInfoRecs = false;

                // Set Flags based on checked rules.
                switch (_rootRecordType)
                {
                    // Each exportable root type sets ExportDataType ("People", "Sources" or
                    // "Repositories") and takes the three include flags from rule positions, which
                    // shift between export-only and mixed mode.
                    case ESyncType.Person:
                        _ExtDataService.GetExtOtherDataAccess().ExportDataType = "People";
                        if (ExportOnlyMode)
                        {
                            // An export-only Person export includes neither repositories,
                            // source-linked info records nor media, whatever is checked.
                            _rules.AlwaysIncludeReposForSources = false;
                            _rules.AlwaysIncludeSourcesForInfoRecs = false;
                            _rules.AlwaysIncludeMedia = false;
                        }
                        else
                        {
                            // In the non-export-only Person tree, the repository rule sits under
                            // RuleSet[0].SubRules[0] (captured before it is forced off) and media
                            // is RuleSet[1]; changing the rule tree layout means changing these indexes.
                            _rules.AlwaysIncludeReposForSources = personReposChecked;
                            _rules.AlwaysIncludeSourcesForInfoRecs = false;
                            _rules.AlwaysIncludeMedia = _rules.RuleSet[1].IsChecked;
                        }
                        break;
                    case ESyncType.Source:
                        _ExtDataService.GetExtOtherDataAccess().ExportDataType = "Sources";
                        if (ExportOnlyMode)
                        {
                            // Export-only Source reads RuleSet[0] as repositories and RuleSet[1]
                            // as media; with [0] checked and [1] unchecked, repositories are
                            // included and media is not.
                            _rules.AlwaysIncludeReposForSources = _rules.RuleSet[0].IsChecked;
                            _rules.AlwaysIncludeSourcesForInfoRecs = false;
                            _rules.AlwaysIncludeMedia = _rules.RuleSet[1].IsChecked;
                        }
                        else
                        {
                            // In mixed mode both positions shift by one, so RuleSet[0], cleared
                            // above, is not read and [1] and [2] give repositories and media.
                            _rules.AlwaysIncludeReposForSources = _rules.RuleSet[1].IsChecked;
                            _rules.AlwaysIncludeSourcesForInfoRecs = false;
                            _rules.AlwaysIncludeMedia = _rules.RuleSet[2].IsChecked;
                        }
                        break;
                    case ESyncType.Repository:
                        _ExtDataService.GetExtOtherDataAccess().ExportDataType = "Repositories";
                        if (ExportOnlyMode)
                        {
                            // Repository exports always include repositories; media comes from
                            // RuleSet[0] when the set has any rule, otherwise media stays off.
                            _rules.AlwaysIncludeReposForSources = true;
                            _rules.AlwaysIncludeSourcesForInfoRecs = false;
                            if (_rules.RuleSet.Count > 0)
                                _rules.AlwaysIncludeMedia = _rules.RuleSet[0].IsChecked;
                            else
                                _rules.AlwaysIncludeMedia = false;
                            
                        }
                        else
                        {
                            _rules.AlwaysIncludeReposForSources = true;
                            _rules.AlwaysIncludeSourcesForInfoRecs = false;
                            // In mixed mode media sits at RuleSet[1], so a set holding only the
                            // cleared first rule leaves media off.
                            if (_rules.RuleSet.Count > 1)
                                _rules.AlwaysIncludeMedia = _rules.RuleSet[1].IsChecked;
                            else
                                _rules.AlwaysIncludeMedia = false;
                        }
                        break;
                    // Any other root type ends the export here without a message.
                    default:
                        TransferInProgress = false;
                        return;
                }

                // Gates the final export; of the steps below, only the backup prompt assigns it.
                bool bOK = true;
                // Starts from the stored external path; the branches below keep it, clear it to
                // force a prompt, or keep it for GEDCOM.
                string Filepath = _ExtDataService.GetExternalFilePath();
                
                // For these two types the stored path is used as the export target as it is.
                if (_ExtDataService.GetExtOtherDataAccess().ExtFileType == EFileInterfaceType.Legacy ||
                    _ExtDataService.GetExtOtherDataAccess().ExtFileType == EFileInterfaceType.FTM)
                {
                    ;
                }
                else if (_ExtDataService.GetExtOtherDataAccess().ExtFileType == EFileInterfaceType.RootsMagic ||
                         _ExtDataService.GetExtOtherDataAccess().ExtFileType == EFileInterfaceType.WikiTree)
                {
                    // Clearing the path makes the file selection prompt below run for these types.
                    Filepath = string.Empty;
                }
                else if (_ExtDataService.GetExtOtherDataAccess().ExtFileType == EFileInterfaceType.GEDCOM ||
                         _ExtDataService.GetExtOtherDataAccess().ExtFileType ==  EFileInterfaceType.GEDCOM)
                {
                    // Only outside export-only mode is GEDCOMAccumulateMode copied into
                    // _GEDCOMAccumulateMode for this export.
                    if (!ExportOnlyMode)
                    {
                        _GEDCOMAccumulateMode = GEDCOMAccumulateMode;
                    }
                }

                // Prompt for export file path.
                if (string.IsNullOrEmpty(Filepath))
                {
                    // The prompt runs only when no path is set yet; a null or empty result leads
                    // to the cancel branch below.
                    Filepath =  _ExtDataService.GetExtOtherDataAccess().SelectFilePath();
                }
                // If filename is still missing, abort.
                if (string.IsNullOrEmpty(Filepath))
                {
                    // The cancellation is sent as a warning tagged DocExport to the import/export
                    // log via Messenger, then the flag is cleared and commands refreshed as on the
                    // finish path.
                    Messenger.Default.Send(new ImportExportLogMessage
                    {
                        Priority = ELogPriority.Warning,
                        Description = "No filename for the GEDCOM output was provided.   Export cancelled.",
                        TechInfo = "",
                        exception = null,
                        TransferMode = EDataTransferType.DocExport
                    });
                    LogUtil.EndXLog("Export command cancelled.");
                    TransferInProgress = false;
                    InvalidateCommands();
                    return;
                }

                if (_ExtDataService.GetExtOtherDataAccess().ExtFileType == EFileInterfaceType.GEDCOM ||
                    _ExtDataService.GetExtOtherDataAccess().ExtFileType == EFileInterfaceType.GEDCOM)
                {
                    // In mixed GEDCOM mode the chosen path must equal OtherFilename, ignoring
                    // case, so the export goes to the external file already open; C:\a\Tree.ged
                    // and c:\A\tree.ged match, while any other name cancels.
                    if (!ExportOnlyMode && string.Compare(Filepath, OtherFilename, true) != 0)
                    {
                        Messenger.Default.Send(new ImportExportLogMessage
                        {
                            Priority = ELogPriority.Warning,
                            Description = "Mismatch of output files found.   Export cancelled.",
                            TechInfo = "",
                            exception = null,
                            TransferMode = EDataTransferType.DocExport
                        });
                        LogUtil.EndXLog("Export command cancelled.");
                        TransferInProgress = false;
                        InvalidateCommands();
                        return;
                    }
                }
                // Only a path that passed the checks above reaches the external access as
                // OutputFilePath.
                _ExtDataService.GetExtOtherDataAccess().OutputFilePath = Filepath;
                // MediaCopyAction is reset to null before each export.
                _MediaService.MediaCopyAction = null;
  
                if (!bOK)
                    Messenger.Default.Send(new ImportExportLogMessage
                           {
                               Priority = ELogPriority.Warning,
                               Description = "Setup of media copying actions was not completed.   Export cancelled.",
                               TechInfo = "",
                               exception = null,
                               TransferMode = EDataTransferType.DocExport
                           });

                // For Legacy we will warn user of highly recommended backup
                if (_otherType == EFileInterfaceType.Legacy)
                {
                    // The backup prompt names the file held in _otherFilename.
                    string Msg = String.Format("You are about to export data to your Legacy file." + Environment.NewLine +
                                               "( {0} )" + Environment.NewLine +
                                               "It is highly recommended you have a current backup copy of this file." + Environment.NewLine +
                                               "Do you want to continue?",
                                               _otherFilename);
                    // With &=, a No answer turns bOK false and nothing is exported, yet the method
                    // still runs the shared finish steps; Button2 is passed as the default button.
                    bOK &= _DialogService.ShowYesNoMessage(Msg, "Export to Legacy", MessageBoxButtonDefault.Button2, OwnerWindow);
                }

                if (bOK)
                {
                    // Conflict state is set up for export (true) just before the transfer runs.
                    InitConflictProperties(true);
                    PerformDataExport();

                    // When no external file name was known, it is filled from the external
                    // service's path after the export.
                    if (string.IsNullOrEmpty(OtherFilename) && _ExtDataService != null)
                    {
                        OtherFilename = _ExtDataService.GetExternalFilePath();
                    }
                }
            }
            catch (AbortDTMException adEx)
            {
                // An AbortDTMException is shown as a warning and not logged; both handlers first
                // remove any cursor override that is still in place.
                Mouse.OverrideCursor = null;
                _DialogService.ShowWarningMessage(adEx.Message, "Operation aborted", OwnerWindow);
            }
            catch (Exception ex)
            {
                // Any other exception is logged and shown with its details; execution then
                // continues to the shared finish steps.
                Mouse.OverrideCursor = null;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred during the export operation.  Export was aborted.", "Contact Fenvalix support.", ex, true, OwnerWindow);
            }

            // Reached after success, a declined prompt or a caught exception, so on each of these
            // paths the flag is cleared and commands are refreshed.
            LogUtil.EndXLog("Export command finished.");

            TransferInProgress = false;

            InvalidateCommands();
        }
        #endregion

        #region Handle AutoUIDMatch Command

        /// <summary>
        /// Enabled only when both grid sets exist and each holds at least one item; the
        /// UpdateMatchedIDs and UpdateVitals predicates use the same test.
        /// </summary>
        private bool CanAutoUIDMatchCommand()
        {
            return (FenvalixGridItemsSet != null) &&                
                    (OtherGridItemsSet != null) &&
                    FenvalixGridItemsSet.Count > 0 &&
                    (OtherGridItemsSet.Count > 0 );
        }

        /// <summary>
        /// When _DirtyExtData is set, the external side is refreshed before matching, so the
        /// refresh always comes first.
        /// </summary>
        private void ExecuteAutoUIDMatchCommand()
        {
            if (_DirtyExtData)
                ExecuteOtherRefreshCommand();

            PerformAutoUIDMatch();
        }
        #endregion

        #region Handle UpdateMatchedIDs Command

        private bool CanUpdateMatchedIDsCommand()
        {
            return (FenvalixGridItemsSet != null) &&
                    (OtherGridItemsSet != null) &&
                    FenvalixGridItemsSet.Count > 0 &&
                    (OtherGridItemsSet.Count > 0 );
        }

        /// <summary>
        /// Same order as UID matching: refresh stale external data first, then update the matched
        /// IDs.
        /// </summary>
        private void ExecuteUpdateMatchedIDsCommand()
        {
            if (_DirtyExtData)
                ExecuteOtherRefreshCommand();

            PerformUpdateMatchedIDs();
        }
        #endregion

        #region Handle UpdateVitals Command
        private bool CanUpdateVitalsCommand()
        {
            return (FenvalixGridItemsSet != null) &&
                    (OtherGridItemsSet != null) &&
                    FenvalixGridItemsSet.Count > 0 &&
                    (OtherGridItemsSet.Count > 0);
        }

        /// <summary>
        /// Refreshes stale external data before updating vitals for linked persons.
        /// </summary>
        private void ExecuteUpdateVitalsCommand()
        {
            if (_DirtyExtData)
                ExecuteOtherRefreshCommand();

            PerformUpdateVitalsForLinkedPersons();

        }
        #endregion

        #region Handle ShowDetailsComparison command

        // This command will be invoked by hitting a button in a cell.   However it will have to pronounce whether it is a Left or Right
        // button in order to determine which dataset is to be referenced: left=other, right=fenvalix.
        private bool CanShowDetailsComparisonCommand(object arg)
        {
            // Always enabled; the execute method reports invalid selections itself.
            return true;
        }
        /// <summary>
        /// Picks one external record and one Fenvalix record, starting from the clicked row and
        /// falling back to the opposite grid's selection or a SYNCID1 lookup. It then fills both
        /// detail sides, marks whether the pair is linked and shows the comparison modally. The
        /// stored selections are cleared once the view closes.
        /// </summary>
        private void ExecuteShowDetailsComparisonCommand(object obj)
        {
            bool dataSelected = false;
            bool fenvalixTargetSet = false;
            bool otherTargetSet = false;

            // Reset on each call so an earlier comparison's linked state is not reused.
            _bCompareLinked = false;

            // Need to store away the target datasets so Set Association can pick it up.
            if (obj is DTMGridModelVM)
            {
                DTMGridModelVM VM = obj as DTMGridModelVM;
                // The clicked row fills its own side; the opposite side takes the single selected
                // item first, then the first item of a multi-selection, else null.
                if (VM.IsExternal)      // Setting target compare datasets with passed items and selected grid items.  
                {
                    _otherCompareSelection = VM;
                    if (SelectedFenvalixGridItem != null)
                    {
                        _fenvalixCompareSelection = SelectedFenvalixGridItem;
                    }
                    else if (SelectedFenvalixGridItems != null && SelectedFenvalixGridItems.Count > 0)
                    {
                        _fenvalixCompareSelection = (DTMGridModelVM)SelectedFenvalixGridItems[0];
                    }
                    else
                        _fenvalixCompareSelection = null;
                }
                else
                {
                    _fenvalixCompareSelection = VM;

                    if (SelectedOtherGridItem != null)
                    {
                        _otherCompareSelection = SelectedOtherGridItem;
                    }
                    else if (SelectedOtherGridItems != null && SelectedOtherGridItems.Count > 0)
                    {
                        _otherCompareSelection = (DTMGridModelVM)SelectedOtherGridItems[0];
                    }
                    else
                        _otherCompareSelection = null;
                }

                
                // With exactly one row selected in each grid, the pair chosen above is used as it
                // is.
                if (SelectedOtherGridItems != null && SelectedFenvalixGridItems != null &&
                    SelectedFenvalixGridItems.Count == 1 &&
                    SelectedOtherGridItems.Count == 1)
                {
                    // We clearly have a single pair of target records, so let's proceed without modification.
                    SetupRightDetails(_fenvalixCompareSelection);
                    SetupLeftDetails(_otherCompareSelection);
                    dataSelected = true;
                }
                else
                {
                    // Otherwise the clicked side decides: with a SYNCID1 and nothing selected
                    // opposite, the opposite grid is searched; more than one opposite selection is
                    // refused; exactly one is used directly.
                    if (!VM.IsExternal)     // Is a Right (Fenvalix) Side ShowDetail
                    {
                        if (!String.IsNullOrEmpty(VM.SYNCID1))
                        {
                            // Example: a Fenvalix row with SYNCID1 "X7" and no external selection
                            // scans OtherGridItemsSet; a row with "X7" becomes the left side and
                            // sets dataSelected. The loop does not stop at a hit, so with several
                            // matches the last is kept, and no match leads to the warning below.
                            if (SelectedOtherGridItems.Count == 0)       // Do a lookup of Other DataService to find the match, before assigning datasets.
                            {
                                // Marks the external side as filled by lookup, so
                                // SelectedOtherGridItem is cleared after the dialog.
                                otherTargetSet = true;
                                foreach (DTMGridModelVM dtmVM in OtherGridItemsSet)
                                {
                                    if (dtmVM.SYNCID1 == VM.SYNCID1)
                                    {
                                        SetupLeftDetails(dtmVM);
                                        _otherCompareSelection = dtmVM;
                                        dataSelected = true;
                                    }
                                }
                                // The right side is filled whether or not a match was found.
                                SetupRightDetails(VM);
                            }
                            else if (SelectedOtherGridItems.Count > 1)
                            {
                                _DialogService.ShowWarningMessage("Only one external record can be selected.", "Invalid Request", OwnerWindow);
                                return;
                            }
                            else                   // Just relying on SelectedGridItem.
                            {
                                _otherCompareSelection = SelectedOtherGridItem;
                                SetupLeftDetails(_otherCompareSelection);
                                SetupRightDetails(VM);
                                dataSelected = true;
                            }
                        }
                        else if (SelectedOtherGridItems.Count == 0)    // No UID and no selected Other items. Nothing to compare.
                        {
                            dataSelected = false;
                        }
                        else if (SelectedOtherGridItems.Count > 1)
                        {
                            _DialogService.ShowWarningMessage("Only one external record can be selected.", "Invalid Request", OwnerWindow);
                            return;
                        }
                        else
                        {
                            // Exactly one external selection: SelectedOtherGridItem becomes the
                            // left side.
                            _otherCompareSelection = SelectedOtherGridItem;
                            SetupLeftDetails(_otherCompareSelection);
                            SetupRightDetails(VM);
                            dataSelected = true;
                        }
                    }
                    else if (VM.IsExternal)     // Is a Left (External) Side ShowDetail
                    {
                        if (!String.IsNullOrEmpty(VM.SYNCID1))
                        {
                            // Mirrors the Fenvalix-side lookup, and also moves the current Fenvalix grid
                            // row to the matched record.
                            if (SelectedFenvalixGridItems.Count == 0)       // Do a lookup of Fenvalix DataService to find the match, before assigning datasets.
                            {
                                // Marks the Fenvalix side as filled by lookup, so
                                // SelectedFenvalixGridItem is cleared after the dialog.
                                fenvalixTargetSet = true;
                                foreach (DTMGridModelVM dtmVM in FenvalixGridItemsSet)
                                {
                                    if (dtmVM.SYNCID1 == VM.SYNCID1)
                                    {
                                        SetupRightDetails(dtmVM);
                                        _fenvalixCompareSelection = dtmVM;

                                        CurrentFenvalixGridItem = dtmVM;
                                        dataSelected = true;
                                    }
                                }
                                SetupLeftDetails(VM);
                            }
                            else if (SelectedFenvalixGridItems.Count > 1)
                            {
                                _DialogService.ShowWarningMessage("Only one Fenvalix record can be selected.", "Invalid Request", OwnerWindow);
                                return;
                            }
                            else                   // Just relying on SelectedGridItem.
                            {
                                // Exactly one Fenvalix selection: SelectedFenvalixGridItem becomes
                                // the right side.
                                _fenvalixCompareSelection = SelectedFenvalixGridItem;
                                SetupRightDetails(SelectedFenvalixGridItem);
                                SetupLeftDetails(VM);
                                dataSelected = true;
                            }
                        }
                        else if (SelectedFenvalixGridItems.Count == 0)
                        {
                            dataSelected = false;
                        }
                        else if (SelectedFenvalixGridItems.Count > 1)
                        {
                            _DialogService.ShowWarningMessage("Only one Fenvalix record can be selected.", "Invalid Request", OwnerWindow);
                            return;
                        }
                        else
                        {
                            _fenvalixCompareSelection = SelectedFenvalixGridItem;
                            SetupRightDetails(SelectedFenvalixGridItem);
                            SetupLeftDetails(VM);
                            dataSelected = true;
                        }
                    }
                }

                // No pair could be formed, so the method returns before the dialog opens.
                if (!dataSelected)
                {
                    _DialogService.ShowWarningMessage("Records need to first be selected on both Fenvalix and External lists.", "Invalid Request", OwnerWindow);
                    return;
            
                }
                // A comparison counts as linked when the Fenvalix record carries a sync ID.
                if (_fenvalixCompareSelection != null)
                    _bCompareLinked = !String.IsNullOrEmpty(_fenvalixCompareSelection.SYNCID1);
            }

            // The view is shown modally, so the stored selections are cleared only after it
            // returns.
            DetailComparisonView cmpview = new DetailComparisonView();
            cmpview.Owner = Application.Current.MainWindow;
            cmpview.ShowDialog();
            cmpview.Close();
  
            _otherCompareSelection = null;
            _fenvalixCompareSelection = null;

            // Only the side filled by lookup has its grid selection cleared; a selection the user
            // made is left as it is.
            if (otherTargetSet)
            {
                SelectedOtherGridItem = null;
            }
            else if (fenvalixTargetSet)
            {
                SelectedFenvalixGridItem = null;
            }
            
            // Refreshes command availability after the selection changes.
            UpdateCommands();
        }

        #endregion

        #region Handle ShowRightDetails command

        // This command will be invoked by hitting a button in a cell.   However it will have to pronounce whether it is a Left or Right
        // button in order to determine which dataset is to be referenced: left=other, right=fenvalix.
        private void ExecuteShowRightDetailsCommand(object obj)
        {
            // Fills the right-side fields, copies them into the shared detail properties, then
            // shows the summary view modally; the left command does the same from the L fields
            // into the same properties.
            if (obj is DTMGridModelVM)
            {
                DTMGridModelVM VM = obj as DTMGridModelVM;
                SetupRightDetails(VM);

                DetailRecordsList = RDetailRecordsList;
                DetailLinksList = RDetailLinksList;
                RecordHeaderText = RRecordHeaderText;
                LinksLabelText = RLinksLabelText;
                ShowDetailLinks = RShowDetailLinks;

                DetailedSummaryView view = new DetailedSummaryView();
                view.Owner = Application.Current.MainWindow;
                view.ShowDialog();
                view.Close();
            }
        }
        private bool CanShowRightDetailsCommand(object obj)
        {
            // Always enabled; the execute method ignores arguments that are not DTMGridModelVM.
            return true;
        }

        /// <summary>
        /// Fills the right-hand (Fenvalix) detail fields for the current root record type; types not
        /// listed leave the previous values in place.
        /// </summary>
        private void SetupRightDetails(DTMGridModelVM record)
        {
            string Heading;

            // Each case calls the matching detail and link lookups with record.ID; Heading comes
            // back through the out parameter and becomes the header text.
            switch (_rootRecordType)
            {

                case ESyncType.Person:

                    RDetailRecordsList = _DataService.GetSubjectDetails(record.ID, out Heading);
                    RDetailLinksList = _DataService.GetSubjectLinkDetails(record.ID);
                    RRecordHeaderText = Heading;
                    RLinksLabelText = "Information records associated with this subject:";
                    RShowDetailLinks = true;
                    break;

                case ESyncType.Source:

                    // Source and Repository still fetch link details but hide the links section
                    // and clear its label.
                    RDetailRecordsList = _DataService.GetSourceDetails(record.ID, out Heading);
                    RDetailLinksList = _DataService.GetSourceLinkDetails(record.ID);
                    RRecordHeaderText = Heading;
                    RLinksLabelText = string.Empty;
                    RShowDetailLinks = false;
                    break;

                case ESyncType.InfoRecord:

                    RDetailRecordsList = _DataService.GetDocumentDetails(record.ID, out Heading);
                    RDetailLinksList = _DataService.GetDocumentLinkDetails(record.ID);
                    RRecordHeaderText = Heading;
                    RLinksLabelText = "Subjects associated with this information record:";
                    RShowDetailLinks = true;
                    break;

                case ESyncType.Repository:

                    RDetailRecordsList = _DataService.GetRepositoryDetails(record.ID, out Heading);
                    RDetailLinksList = _DataService.GetRepositoryLinkDetails(record.ID);
                    RRecordHeaderText = Heading;
                    RLinksLabelText = string.Empty;
                    RShowDetailLinks = false;
                    break;

                // Project, Objective and Task each show their child records in the links section
                // under the label set here.
                case ESyncType.Project:

                    RDetailRecordsList = _DataService.GetProjectDetails(record.ID, out Heading);
                    RDetailLinksList = _DataService.GetProjectLinkDetails(record.ID);
                    RRecordHeaderText = Heading;
                    RLinksLabelText = "Research objectives associated with this project:";
                    RShowDetailLinks = true;
                    break;

                case ESyncType.Objective:

                    RDetailRecordsList = _DataService.GetObjectiveDetails(record.ID, out Heading);
                    RDetailLinksList = _DataService.GetObjectiveLinkDetails(record.ID);
                    RRecordHeaderText = Heading;
                    RLinksLabelText = "Tasks associated with this research objective:";
                    RShowDetailLinks = true;
                    break;

                case ESyncType.Task:

                    RDetailRecordsList = _DataService.GetTaskDetails(record.ID, out Heading);
                    RDetailLinksList = _DataService.GetTaskLinkDetails(record.ID);
                    RRecordHeaderText = Heading;
                    RLinksLabelText = "Information Records found by this task:";
                    RShowDetailLinks = true;
                    break;
            }
        }

        #endregion

        #region Handle ShowLeftDetails command

        private bool CanShowLeftDetailsCommand(object obj)
        {
            // Always enabled; the execute method ignores arguments that are not DTMGridModelVM.
            return true;
        }

        /// <summary>
        /// Mirrors the right-details command using the left-side fields and the same shared
        /// properties.
        /// </summary>
        private void ExecuteShowLeftDetailsCommand(object obj)
        {
            if (obj is DTMGridModelVM)
            {
                DTMGridModelVM VM = obj as DTMGridModelVM;
                SetupLeftDetails(VM);

                DetailRecordsList = LDetailRecordsList;
                DetailLinksList = LDetailLinksList;
                RecordHeaderText = LRecordHeaderText;
                LinksLabelText = LLinksLabelText;
                ShowDetailLinks = LShowDetailLinks;

                DetailedSummaryView view = new DetailedSummaryView();
                view.Owner = Application.Current.MainWindow;
                view.ShowDialog();
                view.Close();
            }
        }

        /// <summary>
        /// Fills the left-hand (external) detail fields; an external Fenvalix file reads through the
        /// Fenvalix data service, other file types through the other-data access.
        /// </summary>
        private void SetupLeftDetails(DTMGridModelVM record)
        {
            string Heading;

            // Person, Source and Repository choose the service by _otherType; for any type other
            // than Fenvalix, the links section is hidden even for persons.
            switch (_rootRecordType)
            {

                case ESyncType.Person:

                    // An external Fenvalix file shows the same link label as the right side.
                    if (_otherType == EFileInterfaceType.Fenvalix)
                    {
                        LDetailRecordsList = _ExtDataService.GetExtFenvalixDataService().GetSubjectDetails(record.ID, out Heading); ;
                        LDetailLinksList = _ExtDataService.GetExtFenvalixDataService().GetSubjectLinkDetails(record.ID);
                        LRecordHeaderText = Heading;
                        LLinksLabelText = "Information records associated with this subject:";
                        LShowDetailLinks = true;
                    }
                    else
                    {
                        LDetailRecordsList = _ExtDataService.GetExtOtherDataAccess().GetSubjectDetails(record.ID, out Heading); ;
                        LDetailLinksList = _ExtDataService.GetExtOtherDataAccess().GetSubjectLinkDetails(record.ID);
                        LRecordHeaderText = Heading;
                        LLinksLabelText = string.Empty;
                        LShowDetailLinks = false;
                    }
                    break;

                case ESyncType.Source:

                    if (_otherType == EFileInterfaceType.Fenvalix)
                    {
                        LDetailRecordsList = _ExtDataService.GetExtFenvalixDataService().GetSourceDetails(record.ID, out Heading);
                        LDetailLinksList = _ExtDataService.GetExtFenvalixDataService().GetSourceLinkDetails(record.ID);
                        LRecordHeaderText = Heading;
                        LLinksLabelText = string.Empty;
                        LShowDetailLinks = false;
                    }
                    else
                    {
                        LDetailRecordsList = _ExtDataService.GetExtOtherDataAccess().GetSourceDetails(record.ID, out Heading);
                        // An empty heading from the other-data access is replaced by the row's
                        // NameCol1 text.
                        if (string.IsNullOrEmpty(Heading))    // Legacy bug? Legacy Source isn't finding record Record. 
                        {
                            Heading = record.NameCol1;
                        }
                        LDetailLinksList = _ExtDataService.GetExtOtherDataAccess().GetSourceLinkDetails(record.ID);
                        LRecordHeaderText = Heading;
                        LLinksLabelText = string.Empty;
                        LShowDetailLinks = false;
                    }

                    break;

                case ESyncType.InfoRecord:

                    // InfoEventDoc and the research types always read through the external Fenvalix
                    // data service, whatever the external file type.
                    LDetailRecordsList = _ExtDataService.GetExtFenvalixDataService().GetDocumentDetails(record.ID, out Heading);
                    LDetailLinksList = _ExtDataService.GetExtFenvalixDataService().GetDocumentLinkDetails(record.ID);
                    LRecordHeaderText = Heading;
                    LLinksLabelText = "Subjects associated with this information record:";
                    LShowDetailLinks = true;
                    break;

                case ESyncType.Repository:

                    if (_otherType == EFileInterfaceType.Fenvalix)
                    {
                        LDetailRecordsList = _ExtDataService.GetExtFenvalixDataService().GetRepositoryDetails(record.ID, out Heading);
                        LDetailLinksList = _ExtDataService.GetExtFenvalixDataService().GetRepositoryLinkDetails(record.ID);
                        LRecordHeaderText = Heading;
                        LLinksLabelText = string.Empty;
                        LShowDetailLinks = false;
                    }
                    else
                    {
                        LDetailRecordsList = _ExtDataService.GetExtOtherDataAccess().GetRepositoryDetails(record.ID, out Heading);
                        // Same fallback as for sources: an empty heading takes the row's NameCol1
                        // text.
                        if (string.IsNullOrEmpty(Heading))    // Legacy bug? Legacy Source isn't finding record Record. 
                        {
                            Heading = record.NameCol1;
                        }
                        LDetailLinksList = _ExtDataService.GetExtOtherDataAccess().GetRepositoryLinkDetails(record.ID);
                        LRecordHeaderText = Heading;
                        LLinksLabelText = string.Empty;
                        LShowDetailLinks = false;
                    }
                    break;

                case ESyncType.Project:

                    LDetailRecordsList = _ExtDataService.GetExtFenvalixDataService().GetProjectDetails(record.ID, out Heading);
                    LDetailLinksList = _ExtDataService.GetExtFenvalixDataService().GetProjectLinkDetails(record.ID);
                    LRecordHeaderText = Heading;
                    LLinksLabelText = "Research objectives associated with this project:";
                    LShowDetailLinks = true;
                    break;

                case ESyncType.Objective:

                    LDetailRecordsList = _ExtDataService.GetExtFenvalixDataService().GetObjectiveDetails(record.ID, out Heading);
                    LDetailLinksList = _ExtDataService.GetExtFenvalixDataService().GetObjectiveLinkDetails(record.ID);
                    LRecordHeaderText = Heading;
                    LLinksLabelText = "Tasks associated with this research objective:";
                    LShowDetailLinks = true;
                    break;

                case ESyncType.Task:

                    LDetailRecordsList = _ExtDataService.GetExtFenvalixDataService().GetTaskDetails(record.ID, out Heading);
                    LDetailLinksList = _ExtDataService.GetExtFenvalixDataService().GetTaskLinkDetails(record.ID);
                    LRecordHeaderText = Heading;
                    LLinksLabelText = "Information Records found by this task:";
                    LShowDetailLinks = true;
                    break;
            }
        }

        #endregion
    }
}
