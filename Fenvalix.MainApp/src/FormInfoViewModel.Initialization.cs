/*
 * Builds the column layout for the subject list grid and handles the switch between the common
 * document view and the per-subject details form. SetupGridColumns fills _subjListColumns with
 * fixed columns plus optional ones that appear only when the project's mapping names hold the
 * matching key, and it registers custom sort comparers for some of them. ExecuteOpenFormDetails
 * navigates to SupportedViews[1] and sends a LoadFormDetailsDataMessage. MsgMonitor and
 * ReInitialize both return to SupportedViews[0]. The _CommandInProgress2 flag is set by the
 * command, read by its CanExecute check, and refreshed through UpdateCommands.
 */
using System;
using System.Windows;
using System.Windows.Threading;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using CommonServiceLocator;
using DevExpress.Data;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using DevExpress.XtraGrid;

namespace Fenvalix.MainApp
{
    public partial class FormInfoViewModel : FenvalixPanelViewModel
    {
        #region initialization

        /// <summary>
        /// Rebuilds the whole column set each call, so a second call replaces the first rather than
        /// appending to it. The order of the Add calls is the left-to-right column order. Optional
        /// columns take their FieldName from the mapping value, so a mapping of "PageCol" to "PG"
        /// yields a Page column bound to "PG", placed right after Alt. ID.
        /// </summary>
        public void SetupGridColumns()
        {
            // Maps logical column keys such as "PageCol" or "RoleCol" to the data field names used
            // by the current project.
            var ProjMappingNames = GetMappingNames();

            _subjListColumns.Clear();
            // A fresh SortComparers instance drops comparers registered by an earlier call. It
            // must be created before the AddSortComparer calls below, which add to it.
            SortComparers = new SortComparers();

            _subjListColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Subject Type",
                FieldName = "SubjectType",
                Width = 55,
                HeaderAngle = 0,
                ExtendedHeight = 50,
                HeaderToolTip = "Type of subject (Person, Business, Real Estate/Buildings)",
                Visible = true,
                IsChecked = false,
                TextAlignment = TextAlignment.Center,
                TextTrimming = TextTrimming.None,
                ShowHeaderToolTip = true,
                AllowSorting = true,
                AllowEditing = false,
                Frozen = false,
                CtrlType = EInfoControlType.Image,
            });

            // Custom sort mode means the grid relies on a registered comparer rather than its own
            // ordering. NumericTextID is paired with the AddSortComparer call for "SUBJECTID"
            // below.
            _subjListColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Subject ID",
                FieldName = "SUBJECTID",
                Width = 55,
                HeaderAngle = 0,
                ExtendedHeight = 50,
                HeaderToolTip = "The Fenvalix identifier for this subject.",
                Visible = true,
                IsChecked = false,
                TextAlignment = TextAlignment.Center,
                TextTrimming = TextTrimming.None,
                SortComparerType = (int)ESortComparerType.NumericTextID,
                SortMode = ColumnSortMode.Custom,
                ShowHeaderToolTip = true,
                AllowSorting = true,
                AllowEditing = false,
                Frozen = false,
                CtrlType = EInfoControlType.Text
            });

            _subjListColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Alt. ID",
                FieldName = "ALTERNATEID",
                Width = 75,
                HeaderAngle = 0,
                ExtendedHeight = 50,
                HeaderToolTip = "An identifier assigned by the user for this subject.",
                Visible = true,
                IsChecked = false,
                TextAlignment = TextAlignment.Center,
                SortComparerType = (int)ESortComparerType.Default,
                SortMode = ColumnSortMode.Custom,
                TextTrimming = TextTrimming.None,
                ShowHeaderToolTip = true,
                AllowSorting = true,
                AllowEditing = false,
                Frozen = false,
                CtrlType = EInfoControlType.Text
            });

            // Each registration uses the same field name as the column's FieldName and the same
            // comparer type as its SortComparerType. Renaming one side without the other leaves
            // the two out of step.
            AddSortComparer(ESortComparerType.NumericTextID, "SUBJECTID");
            AddSortComparer(ESortComparerType.Default, "ALTERNATEID");

            // The Page, Line and Column entries are added only for projects whose mapping defines
            // them. Each one also gets a Default comparer under its mapped field name.
            if (ProjMappingNames.ContainsKey("PageCol"))
            {
                _subjListColumns.Add(new MainGridColumnSettings
                {
                    HeaderText = "Page",
                    FieldName = ProjMappingNames["PageCol"],
                    Width = 75,
                    HeaderAngle = 0,
                    ExtendedHeight = 50,
                    HeaderToolTip = "The page(s) of the document describing this subject.",
                    Visible = true,
                    IsChecked = false,
                    TextAlignment = TextAlignment.Center,
                    TextTrimming = TextTrimming.None,
                    SortComparerType = (int)ESortComparerType.Default,
                    SortMode = ColumnSortMode.Custom,
                    ShowHeaderToolTip = true,
                    AllowSorting = true,
                    AllowEditing = false,
                    Frozen = false,
                    CtrlType = EInfoControlType.Text
                });
                AddSortComparer(ESortComparerType.Default, ProjMappingNames["PageCol"]);
            }

            if (ProjMappingNames.ContainsKey("LineCol"))
            {
                _subjListColumns.Add(new MainGridColumnSettings
                {
                    HeaderText = "Line",
                    FieldName = ProjMappingNames["LineCol"],
                    Width = 75,
                    HeaderAngle = 0,
                    ExtendedHeight = 50,
                    HeaderToolTip = "The line on this document page describing this subject.",
                    Visible = true,
                    IsChecked = false,
                    TextAlignment = TextAlignment.Center,
                    TextTrimming = TextTrimming.None,
                    SortComparerType = (int)ESortComparerType.Default,
                    SortMode = ColumnSortMode.Custom,
                    ShowHeaderToolTip = true,
                    AllowSorting = true,
                    AllowEditing = false,
                    Frozen = false,
                    CtrlType = EInfoControlType.Text
                });
                AddSortComparer(ESortComparerType.Default, ProjMappingNames["LineCol"]);
            }

            if (ProjMappingNames.ContainsKey("ColNumberCol"))
            {
                _subjListColumns.Add(new MainGridColumnSettings
                {
                    HeaderText = "Column",
                    FieldName = ProjMappingNames["ColNumberCol"],
                    Width = 75,
                    HeaderAngle = 0,
                    ExtendedHeight = 50,
                    HeaderToolTip = "The column number (eg., on newspaper page) where article appears involving this subject.",
                    Visible = true,
                    IsChecked = false,
                    SortComparerType = (int)ESortComparerType.Default,
                    SortMode = ColumnSortMode.Custom,
                    TextAlignment = TextAlignment.Center,
                    TextTrimming = TextTrimming.None,
                    ShowHeaderToolTip = true,
                    AllowSorting = true,
                    AllowEditing = false,
                    Frozen = false,
                    CtrlType = EInfoControlType.Text
                });
                AddSortComparer(ESortComparerType.Default, ProjMappingNames["ColNumberCol"]);
            }

            // No SortMode or SortComparerType is set here and no comparer is registered. This
            // column sorts with whatever defaults MainGridColumnSettings carries.
            _subjListColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Subject's Name",
                FieldName = "NAME",
                Width = 150,
                HeaderAngle = 0,
                ExtendedHeight = 50,
                HeaderToolTip = "The name of this subject (common or preferred form).",
                Visible = true,
                IsChecked = false,
                TextAlignment = TextAlignment.Center,
                TextTrimming = TextTrimming.None,
                ShowHeaderToolTip = true,
                AllowSorting = true,
                AllowEditing = false,
                Frozen = false,
                CtrlType = EInfoControlType.Text
            });

            _subjListColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Name as in document",
                FieldName = "ACTUALNAME",
                Width = 150,
                HeaderAngle = 0,
                ExtendedHeight = 50,
                HeaderToolTip = "The actual name of the subject as entered in the document details.",
                Visible = true,
                IsChecked = false,
                TextAlignment = TextAlignment.Center,
                TextTrimming = TextTrimming.None,
                ShowHeaderToolTip = true,
                AllowSorting = true,
                AllowEditing = false,
                Frozen = false,
                CtrlType = EInfoControlType.Text
            });

            // Role, Relationship and Primary? are optional like Page and Line, but no sort
            // comparer is registered for them.
            if (ProjMappingNames.ContainsKey("RoleCol"))
            {
                _subjListColumns.Add(new MainGridColumnSettings
                {
                    HeaderText = "Role",
                    FieldName = ProjMappingNames["RoleCol"],
                    Width = 100,
                    HeaderAngle = 0,
                    ExtendedHeight = 50,
                    HeaderToolTip = "The role of the subject as described in this document.",
                    Visible = true,
                    IsChecked = false,
                    TextAlignment = TextAlignment.Center,
                    TextTrimming = TextTrimming.None,
                    ShowHeaderToolTip = true,
                    AllowSorting = true,
                    AllowEditing = false,
                    Frozen = false,
                    CtrlType = EInfoControlType.Text
                });
            }

            if (ProjMappingNames.ContainsKey("RelationCol"))
            {
                _subjListColumns.Add(new MainGridColumnSettings
                {
                    HeaderText = "Relationship",
                    FieldName = ProjMappingNames["RelationCol"],
                    Width = 100,
                    HeaderAngle = 0,
                    ExtendedHeight = 50,
                    HeaderToolTip = "The relationship of the subject as described in this document.",
                    Visible = true,
                    IsChecked = false,
                    TextAlignment = TextAlignment.Center,
                    TextTrimming = TextTrimming.None,
                    ShowHeaderToolTip = true,
                    AllowSorting = true,
                    AllowEditing = false,
                    Frozen = false,
                    CtrlType = EInfoControlType.Text
                });
            }

            if (ProjMappingNames.ContainsKey("PrincipalCol"))
            {
                // Rendered as a checkbox, so the mapped field is expected to hold a value the
                // checkbox control can show.
                _subjListColumns.Add(new MainGridColumnSettings
                {
                    HeaderText = "Primary?",
                    FieldName = ProjMappingNames["PrincipalCol"],
                    Width = 60,
                    HeaderAngle = 0,
                    ExtendedHeight = 50,
                    HeaderToolTip = "The subject is a principal subject in this document.",
                    Visible = true,
                    IsChecked = false,
                    TextAlignment = TextAlignment.Center,
                    TextTrimming = TextTrimming.None,
                    ShowHeaderToolTip = true,
                    AllowSorting = true,
                    AllowEditing = false,
                    Frozen = false,
                    CtrlType = EInfoControlType.Checkbox
                });
            }

            _subjListColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Details",
                FieldName = "HASDETAILS",
                Width = 55,
                HeaderAngle = 0,
                ExtendedHeight = 50,
                HeaderToolTip = "The details for this subject have been entered if checked.",
                Visible = true,
                IsChecked = false,
                TextAlignment = TextAlignment.Center,
                TextTrimming = TextTrimming.None,
                ShowHeaderToolTip = true,
                AllowSorting = true,
                AllowEditing = false,
                Frozen = false,
                CtrlType = EInfoControlType.Checkbox
            });

            // The list is cleared and refilled in place, so this notification is what tells
            // bindings on SubjListColumns to pick up the new layout.
            RaisePropertiesChanged("SubjListColumns");
        }

        /// <summary>
        /// Only OpenFormDetailsCommand is re-queried. Each call also writes a timestamped log
        /// entry.
        /// </summary>
        public void UpdateCommands()
        {
            // Trigger all commands to reevaluate CanExecute by raising its event.
            LogUtil.Log($"Invalidate FormInfoVM at {DateTime.Now.ToString()}", ELogPriority.Information);
            OpenFormDetailsCommand.RaiseCanExecuteChanged();
        }
        #endregion

        /// <summary>
        /// Acts on one exact message string and ignores every other value. It clears the selection
        /// before navigating to the first supported view.
        /// </summary>
        private void MsgMonitor(string nMsg)
        {
            if (nMsg == "SHOW COMMON DOCUMENT VIEW")
            {
                SelectedSubject = null;
                SupportedViews[0].NavigateExecute();
                // CurrentViewType is set to DetailsForm on this path as well as after opening the
                // details form.
                CurrentViewType = EFormViewTypes.DetailsForm;
                return;
            }
        }

        /// <summary>
        /// Returns false while an open is running or when more than one subject is selected. For
        /// example, two selected subjects give false. A null selection list passes this check, and
        /// the result then depends only on having at least one subject loaded.
        /// </summary>
        private bool CanOpenFormDetails()
        {
            if (_CommandInProgress2)
            {
                return false; // can't save when another save command is active
            }

            if (SelectedSubjects != null && SelectedSubjects.Count > 1)
            {
                return false;
            }

            return SubjectCollection != null && SubjectCollection.Count > 0;
        }

        /// <summary>
        /// Sets the in-progress flag and refreshes commands first, so the command reports it cannot
        /// run again while the navigation and message send are under way.
        /// </summary>
        private void ExecuteOpenFormDetails()
        {
            if (_CommandInProgress2)
            {
                return; // can't save when another save command is active
            }

            _CommandInProgress2 = true;
            UpdateCommands();

            try
            {
                Messenger.Default.Send<UserMessage>(new UserMessage { Message = "Switching to content details form for selected subject." });

                // The position of the selected subject in SubjectCollection is what the details
                // form receives, not the subject object itself.
                var idx = SubjectCollection.IndexOf(SelectedSubject);

                // The details view is navigated to before the load message is sent.
                SupportedViews[1].NavigateExecute();

                // The message always asks for document-level data in the verify-extracted-data
                // context, and it carries the current new-mode state.
                var msg = new LoadFormDetailsDataMessage
                {
                    DetailRecordIdx = idx,
                    Level = ETemplateLevelType.Document,
                    EditorContext = EEditorContext.VerifyExtractedData,
                    IsNew = _isNewMode,
                };
                Messenger.Default.Send(msg);
                // New mode is reset after one send, so only the first open after it was set
                // carries IsNew as true.
                _isNewMode = false;

                CurrentViewType = EFormViewTypes.DetailsForm;
            }
            catch (Exception delException)
            {
                // On failure the flag is cleared, the exception is logged and an error dialog is
                // shown. Execution then continues past the catch block.
                _CommandInProgress2 = false;

                LogUtil.LogException(delException);
                _DialogService.ShowExceptionMessage("An error occured while opening form details. ",
                    "Contact Fenvalix support for assistance.", delException);
            }

            // Reached after both success and failure, so the flag is always cleared and the
            // command re-enabled once the method finishes.
            _CommandInProgress2 = false;
            UpdateCommands();
        }

        /// <summary>
        /// Returns the first grid page of the current document's custom grid settings. It returns
        /// null when the document has no custom settings or the page array is empty.
        /// </summary>
        public DocGridPage GetCustomPageSettings()
        {
            var doc = _DataService.GetCurrentDocument();
            if( doc.CustomGridSettings != null && doc.CustomGridSettings.GridPages.Length > 0)
                return doc.CustomGridSettings.GridPages[0];
            return null;
        }


        /// <summary>
        /// Resets the panel to an empty state. _cleanupInProgress stays true for the whole reset
        /// and is set back to false only at the end.
        /// </summary>
        public void ReInitialize()
        {
            _cleanupInProgress = true;
            SelectedSubject = null;
            _prevSelectedSubject = null;
            // The existing collection is emptied in place before the reference is dropped, so
            // anything still holding that instance sees it empty.
            if (_subjectCollection != null)
            {
                _subjectCollection.Clear();
            }

            SubjectCollection = null;
            // Only _CommandInProgress is reset here. _CommandInProgress2, which guards the
            // open-details command, is left as it is.
            _CommandInProgress = false;

            // Navigates back to the first supported view, the same target that MsgMonitor uses.
            SupportedViews[0].NavigateExecute();

            CurrentViewType = EFormViewTypes.DetailsForm;
            _cleanupInProgress = false;
        }
    }
}
