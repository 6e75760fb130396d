/*
 * Runs the commands of the data transfer manager panel. It deletes Fenvalix records and their sync
 * rows after a confirmation, links or unlinks a compared pair of rows, opens the advanced options
 * and column chooser dialogs, saves or deletes the external link settings, edits a row's sync ID,
 * answers conflict and status messages during a transfer, and auto-matches subjects by universal
 * identifiers. _rootRecordType picks the record type for deletion and gates several commands. The
 * ExternalLinkModelVM held by _ExtDataService supplies the external file ID that links are stamped
 * with. _overwriteConflicts, _abortTransfer and ConflictAction are written by the conflict
 * dialog's commands while TransferConflictHandler's modal dialog is open, and read once it closes.
 * After data changes, string messages are sent so other list views reload.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using DOCUMENT = Fenvalix.Models.DOCUMENT;
using EXTERNALSYNC = Fenvalix.Models.EXTERNALSYNC;
using PROJECT = Fenvalix.Models.PROJECT;
using REPOSITORY = Fenvalix.Models.REPOSITORY;
using RESEARCHOBJECTIVE = Fenvalix.Models.RESEARCHOBJECTIVE;
using RESEARCHTASK = Fenvalix.Models.RESEARCHTASK;
using SOURCE = Fenvalix.Models.SOURCE;
using SUBJECT = Fenvalix.Models.SUBJECT;

namespace Fenvalix.MainApp
{
    public partial class DataTransferMgrViewModel : FenvalixPanelViewModel
    {
        #region Delete Command

        // ***********************************************************************
        // * Delete Fenvalix
        // ***********************************************************************
        void ExecuteDeleteRightItemCommand(object obj)
        {
            // Only a grid row parameter is acted on; any other parameter returns without a prompt
            // or a deletion.
            if (obj is DTMGridModelVM)
            {
                DTMGridModelVM selectedObj = obj as DTMGridModelVM;

                string msg;
                // The plural wording is used only when more than one row is selected; with zero or
                // one selected row, the singular text for the clicked item is shown. The wording
                // follows _rootRecordType, not the item's own type.
                if (SelectedFenvalixGridItems.Count > 1)
                {

                    switch (_rootRecordType)
                    {
                        case ESyncType.Subject:
                            msg = "Are you sure you want to delete these subjects and all links associated with them?";
                            break;
                        case ESyncType.Source:
                            msg = "Are you sure you want to delete these sources?";
                            break;
                        case ESyncType.InfoRecord:
                            msg = "Are you sure you want to delete these information records and all links associated with them?";
                            break;
                        case ESyncType.Repository:
                            msg = "Are you sure you want to delete these repositories?";
                            break;
                        case ESyncType.Project:
                            msg = "Are you sure you want to delete these projects and all of their objectives/tasks?";
                            break;
                        case ESyncType.Objective:
                            msg = "Are you sure you want to delete these objectives and all of their research tasks?";
                            break;
                        case ESyncType.Task:
                            msg = "Are you sure you want to delete these research tasks?";
                            break;
                        default:
                            msg = "Are you sure you want to delete these records?";
                            break;
                    }
                }
                else
                {
                    switch (_rootRecordType)
                    {
                        case ESyncType.Subject:
                            msg = "Are you sure you want to delete this subject and all links associated with it?";
                            break;
                        case ESyncType.Source:
                            msg = "Are you sure you want to delete this source?";
                            break;
                        case ESyncType.InfoRecord:
                            msg = "Are you sure you want to delete this information record and all links associated with it?";
                            break;
                        case ESyncType.Repository:
                            msg = "Are you sure you want to delete this repository?";
                            break;
                        case ESyncType.Project:
                            msg = "Are you sure you want to delete this project and all of its objectives/tasks?";
                            break;
                        case ESyncType.Objective:
                            msg = "Are you sure you want to delete this objective and all of its research tasks?";
                            break;
                        case ESyncType.Task:
                            msg = "Are you sure you want to delete this research task?";
                            break;
                        default:
                            msg = "Are you sure you want to delete this record?";
                            break;
                    }
                }

                // A null result from the Yes/No dialog is treated the same as No, so nothing is
                // deleted.
                bool? result = _DialogService.ShowYesNoMessage(msg, "Data Deletion Warning", MessageBoxButtonDefault.Button3, OwnerWindow);
                if (result ?? false)
                {
                    // The wait cursor set here is cleared at the end of this branch.
                    Mouse.OverrideCursor = Cursors.Wait;

                    // When several rows are selected, each selected row's own record is deleted;
                    // otherwise the clicked item's. Record types outside these cases delete
                    // nothing, but their sync rows are still removed below.
                    foreach (DTMGridModelVM item in (SelectedFenvalixGridItems.Count > 1 ? SelectedFenvalixGridItems.Cast<DTMGridModelVM>() : new List<DTMGridModelVM> { selectedObj }))
                    {
                        // The primary record is deleted here, outside any transaction, with one
                        // DeleteRecord call per row. The EXTERNALSYNC rows are removed afterwards.
                        switch (_rootRecordType)
                        {
                            case ESyncType.Subject:
                                _DataService.GetDataAccess().DeleteRecord<SUBJECT>(item.ID);
                                break;
                            case ESyncType.Source:
                                _DataService.GetDataAccess().DeleteRecord<SOURCE>(item.ID);
                                break;
                            case ESyncType.InfoRecord:
                                _DataService.GetDataAccess().DeleteRecord<DOCUMENT>(item.ID);
                                break;
                            case ESyncType.Repository:
                                _DataService.GetDataAccess().DeleteRecord<REPOSITORY>(item.ID);
                                break;
                            case ESyncType.Project:
                                _DataService.GetDataAccess().DeleteRecord<PROJECT>(item.ID);
                                break;
                            case ESyncType.Objective:
                                _DataService.GetDataAccess().DeleteRecord<RESEARCHOBJECTIVE>(item.ID);
                                break;
                            case ESyncType.Task:
                                _DataService.GetDataAccess().DeleteRecord<RESEARCHTASK>(item.ID);
                                break;
                        }
                    }

                    // Each sync row is removed in its own BeginTransaction/CloseTransaction(true)
                    // pair. The matching grid row is then dropped from FenvalixGridItemsSet and
                    // AcceptChanges is called on the set.
                    if (SelectedFenvalixGridItems.Count > 1)
                    {
                        // This walks backwards because each pass removes a row from
                        // FenvalixGridItemsSet. That row may also be in the selection, so the
                        // selection can shrink while the loop runs.
                        for (int i = SelectedFenvalixGridItems.Count - 1; i >= 0; i--)
                        {
                            var rec = (SelectedFenvalixGridItems[i]) as DTMGridModelVM;
                            _DataService.GetDataAccess().BeginTransaction();
                            _DataService.GetDataAccess().DeleteRecord<EXTERNALSYNC>(rec.SYNCID);
                            FenvalixGridItemsSet.Remove(rec);
                            FenvalixGridItemsSet.AcceptChanges();
                            _DataService.GetDataAccess().CloseTransaction(true);
                        }
                    }
                    else
                    {
                        // Single-row path: the clicked item's sync row, keyed by its SYNCID, is
                        // removed the same way.
                        _DataService.GetDataAccess().BeginTransaction();
                        _DataService.GetDataAccess().DeleteRecord<EXTERNALSYNC>(selectedObj.SYNCID);
                        FenvalixGridItemsSet.Remove(selectedObj);
                        FenvalixGridItemsSet.AcceptChanges();
                        _DataService.GetDataAccess().CloseTransaction(true);
                    }
                    // After deletion, the Fenvalix grid is rebuilt, the other side is refreshed
                    // and _ExtDataService resets its transfer structures, so later transfers start
                    // from the reduced data.
                    ResetFenvalixGridData();
                    ExecuteOtherRefreshCommand();
                    _ExtDataService.ResetTransferStructures(false, true, null, true);

                    // Every list view that might show a deleted record, or a link to one, is told
                    // to reload. The strings must match exactly what the receivers register for.
                    Messenger.Default.Send<String>("REFRESH THE DOCUMENTS LIST");
                    Messenger.Default.Send<String>("REFRESH THE SUBJECTS LIST");
                    Messenger.Default.Send<String>("REFRESH THE SOURCES LIST");
                    Messenger.Default.Send<String>("REFRESH THE REPOSITORIES LIST");
                    Messenger.Default.Send<String>("REFRESH THE PROJECTS LIST");
                    Messenger.Default.Send<String>("REFRESH THE OBJECTIVES LIST");
                    Messenger.Default.Send<String>("REFRESH THE TASKS LIST");
                    Messenger.Default.Send<String>("REFRESH THE EXTERNAL FILES LIST");
                    // The data-change message carries the clicked item's CLOOZRECTYPE cast to
                    // ESyncType, even when several rows were deleted.
                    Messenger.Default.Send<FenvalixDataChangeMessage>(new FenvalixDataChangeMessage() { SyncType = (ESyncType)selectedObj.CLOOZRECTYPE });
                    Mouse.OverrideCursor = null;
                }
            }
        }
        /// <summary>
        /// Always enabled; the parameter type check inside ExecuteDeleteRightItemCommand does the
        /// gating.
        /// </summary>
        bool CanDeleteRightItemCommand(object obj)
        {
            return true;
        }

        #endregion



        #region Link Command

        // ***********************************************************************
        // * Link
        // ***********************************************************************
        bool CanLinkButtonCommand()
        {
            // In link mode, the Fenvalix side must have no external ID yet. In unlink mode, both
            // sides must already be linked to the same external ID (SYNCID1).
            if (ShowLinkBtn)
            {
                // Example: both sides selected and the Fenvalix row has SYNCID1 "" gives true. If
                // the Fenvalix row already holds an external ID, linking is refused.
                return (_fenvalixCompareSelection != null && _otherCompareSelection != null && string.IsNullOrEmpty(_fenvalixCompareSelection.SYNCID1));
            }
            else
            {
                // Example: the Fenvalix and other rows both hold SYNCID1 "I12" and _bCompareLinked
                // is set gives true; a different ID on either side gives false.
                return (_otherCompareSelection != null && _fenvalixCompareSelection != null && _bCompareLinked && _otherCompareSelection.SYNCID1 == _fenvalixCompareSelection.SYNCID1);
            }
        }

        void ExecuteLinkButtonCommand()
        {
            // The action is chosen by _bCompareLinked. ShowLinkBtn is flipped afterwards so that
            // CanLinkButtonCommand switches to the other mode on the next evaluation.
            if (_bCompareLinked)
            {
                Unlink(_fenvalixCompareSelection);
                ShowLinkBtn = true;
            }
            else
            {
                // If the Fenvalix row already has an ID, nothing is linked, but the selection and
                // command refresh below still run.
                if (string.IsNullOrEmpty(_fenvalixCompareSelection.SYNCID1))
                {
                    // The link copies only the external SYNCID1 onto the Fenvalix row before Link
                    // saves it.
                    _fenvalixCompareSelection.SYNCID1 = _otherCompareSelection.SYNCID1;
                    Link(_fenvalixCompareSelection);
                    ShowLinkBtn = false;
                }
            }
            // If nothing was selected, the compared Fenvalix row becomes the selection so the grid
            // shows the row that just changed.
            if (SelectedFenvalixGridItem == null)
            {
                SelectedFenvalixGridItem = _fenvalixCompareSelection;
            }
            // Raised even when the selection is unchanged, so bound views re-read the row whose
            // SYNCID1 changed. UpdateCommands then re-evaluates CanExecute for the link button and
            // the other commands.
            RaisePropertiesChanged("SelectedFenvalixGridItem");
            UpdateCommands();
        }

        #endregion


        #region Advanced Options Command

        // ***********************************************************************
        // * Advanced Options
        // ***********************************************************************
        void ShowAdvancedOptions(AdvancedOptionsMessage obj)
        {
            // Only messages whose sender is a DataTransferMgrViewModel are handled. The dialog is
            // owned by this panel's window only when this instance sent the message and that
            // window is loaded; otherwise the application's main window owns it.
            if (obj != null && obj.Sender is DataTransferMgrViewModel)
            {
                AdvancedOptions dlg = new AdvancedOptions(obj.FileInterfaceType, obj.ExternalFileID);
                if (obj.Sender == this && OwnerWindow.IsLoaded)
                {
                    dlg.Owner = OwnerWindow;
                }
                else
                {
                    dlg.Owner = Application.Current.MainWindow;
                }
                // ShowDialog blocks until the user closes the dialog; Cleanup and Close then run
                // in that order.
                dlg.ShowDialog();
                dlg.Cleanup();
                dlg.Close();
                dlg = null;
            }
        }

        bool CanAdvancedOptionsCommand()
        {
            // Advanced options exist only for subject roots, and not when the other file is
            // FileMaker.
            return OtherFileType != EFileInterfaceType.FILEMAKER && _rootRecordType == ESyncType.Subject;
        }

        void ExecuteAdvancedOptionsCommand()
        {
            // The external file ID is looked up by OtherFilename each time the command runs.
            ShowAdvancedOptions(new AdvancedOptionsMessage()
                { FileInterfaceType = _otherType, ExternalFileID = _DataService.GetDataAccess().LookupSyncFileIDByName(OtherFilename), Sender = this });
        }

        #endregion


        #region Column Chooser

        // ***********************************************************************
        // * Column Chooser
        // ***********************************************************************
        bool CanChooseColumnsCommand()
        {
            // The column chooser is offered only when subjects are the root record type.
            return (_rootRecordType == ESyncType.Subject);
        }

        /// <summary>
        /// Captures current column settings of each grid for later use
        /// </summary>
        private void ExtractColumnDetails()
        {
            // SetDTMGridMessage with SaveColumns set asks the grid views to store their layout.
            // The check below reads _RtGridColSettings and _RtGridSortSettings, so it relies on
            // the send having updated them by the time it returns.
            Messenger.Default.Send<SetDTMGridMessage>(new SetDTMGridMessage()
                { RootRecordType = _rootRecordType, ResetGrids = false, SaveColumns = true });
            // When no columns were captured (null or empty), _CustomIDColumns keeps its previous
            // value instead of being overwritten with an empty layout.
            if (_RtGridColSettings != null && _RtGridColSettings.Count > 0)
            {
                MainGridSettings settings = new MainGridSettings() { Columns = _RtGridColSettings.ToList(), SortDescriptions = _RtGridSortSettings };
                _CustomIDColumns = Serializer.Serialize(settings);
            }
        }

        private void ExecuteChooseColumns()
        {
            // The dialog's DataContext is this view model, so it works on ColumnSettings directly.
            ColumnChooserView dlg = new ColumnChooserView();
            dlg.Owner = Application.Current.MainWindow;
            dlg.DataContext = this;
            // The layout is captured before the dialog opens, and again after the grid is rebuilt
            // on OK, so _CustomIDColumns matches the grid both times.
            ExtractColumnDetails();

            // A Cancel or null dialog result leaves column visibility unchanged.
            if (dlg.ShowDialog() ?? false)
            {
                foreach (MainGridColumnSettings item in ColumnSettings)
                {
                    // IsChecked is the dialog's working value. It is copied to Visible only on OK,
                    // so cancelled edits never reach the grid.
                    item.Visible = item.IsChecked;
                }
                ResetGridData();
                ExtractColumnDetails();
            }
            dlg?.Close();
        }

        public void UpdateColumnSettings()
        {
            // Merges the stored custom layout with the default one. The default decides which
            // columns may exist: a default column with positive Width is appended when missing
            // from the custom layout, and one with zero or negative Width is removed from it.
            // Example: default ALTFIELD1 with Width 80, absent from the custom layout, gets
            // appended; a default column with Width 0 that is present gets removed.
            MainGridSettings defaultIDSettings = Serializer.Deserialize<MainGridSettings>(_DefaultIDColumns) as MainGridSettings;
            MainGridSettings customIDSettings;
            // First-time case: the custom layout becomes a copy of the defaults and the method
            // returns early. The header refresh and the _RtGridColSettings update below are
            // skipped.
            if (string.IsNullOrEmpty(_CustomIDColumns))
            {
                customIDSettings = Serializer.Deserialize<MainGridSettings>(_DefaultIDColumns) as MainGridSettings;
                _CustomIDColumns = Serializer.Serialize(customIDSettings);
                return;
            }
            else
            {
                customIDSettings = Serializer.Deserialize<MainGridSettings>(_CustomIDColumns) as MainGridSettings;
            }

            // Modify data settings to be in sync with the current column settings
            foreach (MainGridColumnSettings defaultItem in defaultIDSettings.Columns)
            {
                if (defaultItem.Width > 0)
                {
                    bool found = false;
                    foreach (MainGridColumnSettings customColumn in customIDSettings.Columns)
                    {
                        // Columns are matched by FieldName, and the first match ends the search.
                        if (customColumn.FieldName == defaultItem.FieldName)
                        {
                            found = true;
                            break;
                        }
                    }
                    if (!found)
                    {
                        customIDSettings.AddColumn(defaultItem);
                    }
                }
                else
                {
                    foreach (MainGridColumnSettings customItem in customIDSettings.Columns)
                    {
                        if (customItem.FieldName == defaultItem.FieldName)
                        {
                            // The loop breaks right after Remove, so the foreach never continues
                            // over the modified collection.
                            customIDSettings.Columns.Remove(customItem);
                            break;
                        }
                    }
                }
            }

            // get the current view's user defined field header values since they can also be updated from extrenal views.
            foreach (MainGridColumnSettings item in customIDSettings.Columns)
            {
                // The two user-field columns are found by MappingName, not FieldName, and get
                // their header text from the current options.
                switch (item.MappingName)
                {
                    case "ALTFIELD1":
                        item.HeaderText = _ConfigService.GetOptions().UserField1Header;
                        break;
                    case "ALTFIELD2":
                        item.HeaderText = _ConfigService.GetOptions().UserField2Header;
                        break;
                }
            }

            // _RtGridColSettings is replaced with a new collection and the custom string is
            // reserialized, so both hold the merged result.
            _RtGridColSettings = new ObservableCollection<MainGridColumnSettings>(customIDSettings.Columns);
            _CustomIDColumns = Serializer.Serialize(customIDSettings);
        }

        #endregion

        #region SaveExtLinks Command

        // ***********************************************************************
        // * Save External Links 
        // ***********************************************************************
        bool CanSaveExtLinksCommand()
        {
            // Enabled when the link model has unsaved changes, or when its external file has no
            // path. The no-path case lets ExecuteSaveExtLinksCommand delete the link.
            return (_ExtDataService != null && _ExtDataService.GetExternalLinkModelVM() != null &&
                (_ExtDataService.GetExternalLinkModelVM().IsChanged || string.IsNullOrEmpty(_ExtDataService.GetExternalLinkModelVM().ExternalFile.SYNCFILEPATH)));
        }

        void ExecuteSaveExtLinksCommand()
        {
            ExternalLinkModelVM extLinks = _ExtDataService.GetExternalLinkModelVM();
            if (extLinks != null)
            {
                // A non-empty SYNCFILEPATH saves the link model; an empty one deletes the whole
                // external link model.
                if (!string.IsNullOrEmpty(extLinks.ExternalFile.SYNCFILEPATH))
                {
                    _DataService.SaveExternalLinkModel(extLinks);
                }
                else
                {
                    _DataService.DeleteExternalLinkModel(extLinks);
                }
                // The external files list and the record lists that may show link state are told
                // to reload.
                Messenger.Default.Send<String>("REFRESH THE EXTERNAL FILES LIST");
                Messenger.Default.Send<String>("REFRESH THE DOCUMENTS LIST");
                Messenger.Default.Send<String>("REFRESH THE SUBJECTS LIST");
                Messenger.Default.Send<String>("REFRESH THE SOURCES LIST");
                Messenger.Default.Send<String>("REFRESH THE REPOSITORIES LIST");
            }
        }
        #endregion

        #region EditSyncID Command
        // ***********************************************************************
        // * Edit SyncID 
        // ***********************************************************************
        bool CanEditSyncIDCommand()
        {
            // Requires a current Fenvalix row and an existing external link model.
            return (CurrentFenvalixGridItem != null && _ExtDataService.GetExternalLinkModelVM() != null);
        }

        void ExecuteEditSyncIDCommand()
        {
            // The row is stamped with the current external file ID before any checks. If neither
            // ID field changed, it is restored from SYNCFILEIDOriginalValue at the end.
            Int64 extFileId = _ExtDataService.GetExternalLinkModelVM().ExternalFile.SYNCFILEID;
            CurrentFenvalixGridItem.SYNCFILEID = extFileId;
            string enteredIDVal = CurrentFenvalixGridItem.SYNCID1;
            // An empty entered ID skips the clash check, because it leads to an unlink below.
            if (!string.IsNullOrEmpty(enteredIDVal))
            {
                // One external record may be linked to only one Fenvalix record. On a clash, the
                // typed ID is reverted and nothing is saved.
                if (_ExtDataService.AlreadyInUseCheck(RootRecordType, CurrentFenvalixGridItem))
                {
                    _DialogService.ShowErrorMessage("Another record is already linked to the same external record.", "Invalid Operation", null);
                    CurrentFenvalixGridItem.SYNCID1 = CurrentFenvalixGridItem.SYNCID1OriginalValue;
                    return;
                }
            }
            // The database is touched only when SYNCUNIQUEID or SYNCID1 changed. An empty SYNCID1
            // unlinks the row, and any other value links it.
            if (_currentFenvalixGridItem.SYNCUNIQUEIDIsChanged || _currentFenvalixGridItem.SYNCID1IsChanged)
            {
                if (string.IsNullOrEmpty(enteredIDVal))
                {
                    Unlink(CurrentFenvalixGridItem);
                }
                else
                {
                    Link(CurrentFenvalixGridItem);
                }
                RaisePropertiesChanged("CurrentFenvalixGridItem");
            }
            else
            {
                CurrentFenvalixGridItem.SYNCFILEID = CurrentFenvalixGridItem.SYNCFILEIDOriginalValue;
            }
        }

        #endregion


        /// <summary>
        /// Builds the banner texts for the advanced options. Each GetAdvancedOptionText call
        /// returns a text and also fills an out string. The import call fills dispText and the
        /// export call fills fileTypeString, and both banners use fileTypeString.
        /// </summary>
        private void UpdateAdvancedOptions(UpdateAdvanceOptionsMessage msg)
        {
            string fileTypeString = "";
            string dispText = "";
            string IDField1Text = _ExtDataService.GetAdvancedOptionText(msg.ImportAltID, _otherType, out dispText);
            string IDField2Text = _ExtDataService.GetAdvancedOptionText(msg.ExportAltID, _otherType, out fileTypeString);

            // The import banner shows only when import is active and ImportAltID is above None.
            // Example: ImportActive true with ImportAltID None hides the banner and clears its
            // text.
            if (msg.ImportActive && msg.ImportAltID > EAltIDHandling.None)
            {
                AdvancedImportText = $"Option set: Import {fileTypeString}'s {dispText} value as Alternate ID."; ;
                AdvancedImportIsVisible = true;
            }
            else
            {
                AdvancedImportText = "";
                AdvancedImportIsVisible = false;
            }

            // The export banner follows the same rule, using ExportActive and ExportAltID.
            if (msg.ExportActive && msg.ExportAltID > EAltIDHandling.None)
            {
                AdvancedExportText = $"Option set: Export Alternate ID as {fileTypeString} {IDField2Text} value.";
                AdvancedExportIsVisible = true;
            }
            else
            {
                AdvancedExportText = "";
                AdvancedExportIsVisible = false;
            }

            // The UID override banner shows whenever ExportUIDActive is set; ExportUID only picks
            // which of the two texts appears.
            if (msg.ExportUIDActive)
            {
                AdvancedUIDOverrideIsVisible = true;
                if (msg.ExportUID)
                {
                    AdvancedUIDOverrideText = $"Option Overridden: Export now set to include Unique Identifiers.";
                }
                else
                {
                    AdvancedUIDOverrideText =  $"Option Overridden: Unique Identifiers for individuals will not be exported.";
                }
                AdvancedUIDOverrideIsVisible = true;
            }
            else
            {
                AdvancedUIDOverrideText = string.Empty;
                AdvancedUIDOverrideIsVisible = false;
            }
            // The chosen alternate ID and UID settings are written to the log.
            LogUtil.Log($"DTM UpdateAdvOpts: _AdvAltID Export = {msg.ImportAltID.ToString()}   _AdvAltID Import = {msg.ExportAltID.ToString()}  ExportUID = {msg.ExportUID.ToString()}");

        }

        #region ConflictWindow Commands

        /// <summary>
        /// The conflict dialog's buttons only set _overwriteConflicts. TransferConflictHandler
        /// reads it after the modal dialog closes.
        /// </summary>
        void ExecuteOverwriteExistingCommand()
        {
            _overwriteConflicts = true;
        }
        bool CanOverwriteExistingCommand()
        {
            return true;
        }

        void ExecuteKeepExistingCommand()
        {
            _overwriteConflicts = false;
        }

        bool CanKeepExistingCommand()
        {
            return true;
        }

        /// <summary>
        /// Clears any wait cursor so the user can work with the dialog. _abortTransfer and
        /// _overwriteConflicts are reset before it opens, so a previous conflict's choice does not
        /// carry over. Conflicts is published for the dialog to show.
        /// </summary>
        private void TransferConflictHandler(TransferConflictMessage msg)
        {
            Mouse.OverrideCursor = null;
            DataTransferConflictView dlg = new DataTransferConflictView();
            _abortTransfer = false;
            dlg.Owner = Application.Current.MainWindow;
            Conflicts = msg.Conflicts;
            _overwriteConflicts = false;
            dlg.ShowDialog();
            dlg.Owner = null;
            dlg.Close();
            // ConflictAction is read as the dialog left it; this handler does not reset it
            // beforehand. The response goes back through msg.CallBack once the dialog has closed.
            ConflictResponse obj = new ConflictResponse() { Overwrite = _overwriteConflicts, DesiredAction = ConflictAction, AbortTransfer = _abortTransfer };
            msg.CallBack(obj);
        }

        /// <summary>
        /// Returns false only after the user confirms an abort. In that case the response fields
        /// are set to abort the transfer, with no overwrite and the skipImport action. A No or null
        /// answer returns true.
        /// </summary>
        public bool CloseConflictQuery(DevExpress.Xpf.Core.ThemedWindow sender)
        {
            // This tells the winow not to close because it was triggered by the right click close option on the main window.
            // Only way to exit is to abort the transfer process.
            Mouse.OverrideCursor = null;
            var msg = $"You must make a selection before continuing the data transfer.{Environment.NewLine}Do you want to abort the entire data transfer?";
            var result = _DialogService.ShowYesNoMessage(msg, "Data Conflict Needs Resolution", MessageBoxButtonDefault.Button2, sender);
            if (result == true)
            {
                _abortTransfer = true;
                _overwriteConflicts = false;
                ConflictAction = EConflictAction.skipImport;
                return false;
            }
            return true;
        }

        #endregion


        #region Transfer Execution

        private void UpdateTransferStatus(TransferStatusMessage obj)
        {
            // A hidden message clears the text and the bar together. A visible one updates only
            // what it supplies: ActionText when it is non-empty, and BarValue when it lies from 0
            // to 100. Example: BarValue -1 with new text changes only the text.
            if (obj.IsVisible)
            {
                if (!string.IsNullOrEmpty(obj.ActionText))
                {
                    ActionText = obj.ActionText;
                    ActionIsVisible = true;
                }
                if (obj.BarValue >= 0 && obj.BarValue <= 100)
                {
                    ProgBarValue = obj.BarValue;
                    ProgBarIsVisible = true;
                }
            }
            else
            {
                ProgBarValue = 0;
                ActionText = "";
                ProgBarIsVisible = false;
                ActionIsVisible = false;
            }
        }


        /// <summary>
        /// Runs only for subject roots with a non-FileMaker file and a saved external link that has
        /// a file. Each unlinked Fenvalix row has its SUBJECTUIDLIST looked up in the other side's
        /// UIDDirectory. The returned row number indexes OtherGridItemsSet directly, so the
        /// directory and that set must be in the same order.
        /// </summary>
        private void PerformAutoUIDMatch()
        {
            if (OtherFileType == EFileInterfaceType.FILEMAKER)
            {
                return;
            }
            if (RootRecordType != ESyncType.Subject)
            {
                return;
            }

            ExternalLinkModelVM savedExtLink = _ExtDataService.GetExternalLinkModelVM();
            if (savedExtLink == null || savedExtLink.ExternalFile == null)
            {
                return;
            }

            // Attempt to match records before starting the data transfer process
            Int32 matches = 0;
            Int64 savedExtFileID = savedExtLink.ExternalFile.SYNCFILEID;
            bool alreadyInUse = false;
            foreach (DTMGridModelVM rec in FenvalixGridItemsSet)
            {
                // The condition comes down to SYNCID1 being empty or exactly "?".
                if (string.IsNullOrEmpty(rec.SYNCID1) || (!string.IsNullOrEmpty(rec.SYNCID1) && rec.SYNCID1 == "?"))
                {
                    int otherRow = _ExtDataService.GetExtOtherDataAccess().UIDDirectory.FindRowNo(rec.SUBJECTUIDLIST);

                    // Found a match - fill in linking data and update DB
                    if (otherRow >= 0)
                    {
                        // If the external row is already linked to another Fenvalix record, the
                        // row is skipped and logged. The flag adds a note to the result message.
                        if (_ExtDataService.AlreadyInUseCheck(RootRecordType, OtherGridItemsSet[otherRow]))
                        {
                            LogUtil.Log($"Another record is already linked to same external RIN ({OtherGridItemsSet[otherRow].SYNCID1}) ", ELogPriority.Warning);
                            alreadyInUse = true;
                            continue;
                        }

                        Int64 otherID = OtherGridItemsSet[otherRow].ID;
                        // All sync IDs and the file ID are copied from the external row and the
                        // UID lists are merged. SUBJECTFSFTID is filled from SYNCID4 only when it
                        // is empty.
                        rec.SYNCUNIQUEID = OtherGridItemsSet[otherRow].SYNCUNIQUEID;
                        rec.SYNCFILEID = savedExtFileID;
                        rec.SYNCID1 = OtherGridItemsSet[otherRow].SYNCID1;
                        rec.SYNCID2 = OtherGridItemsSet[otherRow].SYNCID2;
                        rec.SYNCID3 = OtherGridItemsSet[otherRow].SYNCID3;
                        rec.SYNCID4 = OtherGridItemsSet[otherRow].SYNCID4;
                        rec.UIDLIST = OtherGridItemsSet[otherRow].UIDLIST;
                        rec.SUBJECTUIDLIST = UIDUtils.CombineUIDLists(rec.SUBJECTUIDLIST, OtherGridItemsSet[otherRow].UIDLIST);
                        if (string.IsNullOrEmpty(rec.SUBJECTFSFTID))
                        {
                            rec.SUBJECTFSFTID = OtherGridItemsSet[otherRow].SYNCID4;
                        }
                        _ExtDataService.UpdateSyncRecord(rec.ID, RootRecordType, rec, false);
                        matches++;
                    }
                }
            }
            // After at least one match, the external links are saved if allowed. Rows whose FSFTID
            // or UID list changed are then written back to their SUBJECT records, and the grid is
            // rebuilt.
            if (matches > 0)
            {
                if (SaveExternalLinksComand.CanExecute(null))
                {
                    SaveExternalLinksComand.Execute(null);
                }

                foreach (DTMGridModelVM rec in FenvalixGridItemsSet)
                {
                    if (rec.SUBJECTFSFTIDIsChanged || rec.SUBJECTUIDLISTIsChanged)
                    {
                        SUBJECT subject = _DataService.GetDataAccess().GetRecord<SUBJECT>(rec.ID);
                        if (subject != null)
                        {
                            subject.FSFTID = rec.SUBJECTFSFTID;
                            subject.UIDLIST = rec.SUBJECTUIDLIST;
                            _DataService.GetDataAccess().UpdateRecord(subject);
                        }
                    }
                }

                ResetGridData();
            }

            // Example: 1 match gives the singular text, and 3 matches give "3 subjects were
            // linked…". With 0 matches no dialog is shown at all, even when rows were skipped as
            // already in use.
            string msg = "{0} subjects were linked with the external file based on matching Universal Identification values.";
            if (matches == 0)
            {
                msg = "{0} additional subjects with matching Universal Identification values were found.";
            }
            else if (matches == 1)
            {
                msg = "{0} subject was linked with the external file based on matching Universal Identification values.";
            }
            if (alreadyInUse)
            {
                msg += Environment.NewLine + Environment.NewLine + "Some subjects were skipped because they would have resulted in several Fenvalix persons being linked to the same external person.";
            }
            if (matches > 0)
            {
                _DialogService.ShowInfoMessage(string.Format(msg, matches.ToString()), "Auto-Link Results", OwnerWindow);
            }
        }

        /// <summary>
        /// For rows that are already linked, SYNCID2 to SYNCID4 and the UID data are refreshed from
        /// the external row matched by UID. SYNCID1 is left unchanged.
        /// </summary>
        private void PerformUpdateMatchedIDs()
        {
            // Auto update of matched IDs is currently limited to Subject type records
            // Exclude FileMaker    
            if (OtherFileType == EFileInterfaceType.FILEMAKER)
            {
                return;
            }
            if (RootRecordType != ESyncType.Subject)
            {
                return;
            }

            Int64 savedExtFileID = _ExtDataService.GetExternalLinkModelVM().ExternalFile.SYNCFILEID;

            // Attempt to match records before starting the data transfer process
            int matches = 0;
            foreach (DTMGridModelVM rec in FenvalixGridItemsSet)
            {
                if (!string.IsNullOrEmpty(rec.SYNCID1) && rec.SYNCID1 != "?")
                {
                    int otherRow = _ExtDataService.GetExtOtherDataAccess().UIDDirectory.FindRowNo(rec.SUBJECTUIDLIST);

                    // Found a match - fill in linking data and update DB
                    if (otherRow >= 0)
                    {
                        // The comparison treats null as empty and ignores case. Example: null
                        // against "" counts as equal, and "abc" against "ABC" counts as equal, so
                        // neither triggers an update.
                        if ((string.Compare((rec.SYNCID2??string.Empty), (OtherGridItemsSet[otherRow].SYNCID2??string.Empty), true) != 0) ||
                               ((string.Compare((rec.SYNCID3 ?? string.Empty), (OtherGridItemsSet[otherRow].SYNCID3 ?? string.Empty), true) != 0) ||
                               ((string.Compare((rec.SYNCID4 ?? string.Empty), (OtherGridItemsSet[otherRow].SYNCID4 ?? string.Empty), true) != 0))))
                        {
                            Int64 otherID = OtherGridItemsSet[otherRow].ID;
                            rec.SYNCUNIQUEID = OtherGridItemsSet[otherRow].SYNCUNIQUEID;
                            rec.SYNCFILEID = savedExtFileID;
                            rec.SYNCID2 = OtherGridItemsSet[otherRow].SYNCID2 ?? string.Empty;
                            rec.SYNCID3 = OtherGridItemsSet[otherRow].SYNCID3 ?? string.Empty;
                            rec.SYNCID4 = OtherGridItemsSet[otherRow].SYNCID4 ?? string.Empty; ;
                            rec.UIDLIST = OtherGridItemsSet[otherRow].UIDLIST;
                            rec.SUBJECTUIDLIST = UIDUtils.CombineUIDLists(rec.SUBJECTUIDLIST, OtherGridItemsSet[otherRow].UIDLIST);
                            if (string.IsNullOrEmpty(rec.SUBJECTFSFTID))
                            {
                                rec.SUBJECTFSFTID = OtherGridItemsSet[otherRow].SYNCID4;
                            }
                            _ExtDataService.UpdateSyncRecord(rec.ID, RootRecordType, rec, false);
                            matches++;
                        }
                    }
                }
            }

            // Only when something changed are the subjects list refreshed and the count reported.
            if (matches > 0)
            {
                Messenger.Default.Send<String>("REFRESH THE SUBJECTS LIST");
                string msg = "{0} linked item(s) had ID values updated.";
                _DialogService.ShowInfoMessage(string.Format(msg, matches.ToString()), "Linked ID Update", OwnerWindow);
            }
        }

        #endregion
    }
}
