/*
 * Handles the subject editor's grid commands: opening the selected row of the active tab for
 * editing, choosing and best-fitting columns, switching tabs, wiring grid action events, measuring
 * text and releasing resources on unload. The Execute methods share the _CommandInProgress flag,
 * which blocks re-entry and is reset after each try/catch, and then call UpdateCommands so
 * can-execute states refresh. Edit and best-fit requests are sent through the DevExpress
 * Messenger, so whatever receives those messages does the actual work. ChangeActiveView stores the
 * active view's index in _currentSupportedView, and the next tab change uses it to release that
 * view's selections.
 */
using Microsoft.Win32;
using System;
using System.Security.Authentication;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using DevExpress.Xpf.Grid;
using Fenvalix.Models;
using System.Collections.Generic;
using Fenvalix.AccessSupport;
using System.Globalization;
using DevExpress.Xpf.PropertyGrid;
using DevExpress.Xpf.Dialogs;
using DevExpress.Drawing;

namespace Fenvalix.MainApp
{
    public partial class SubjectEditorViewModel : FenvalixPanelViewModel, IInfoGridViewModel
    {
        /// <summary>
        /// Static lookup shared by all instances. It pairs the numeric codes 1 and 2 with the
        /// labels "Parent" and "Child".
        /// </summary>
        private static readonly KeyValuePair<int, string>[] _ParentChildOpts = new KeyValuePair<int, string>[]
        {
            new KeyValuePair<int, string>(1, "Parent"),
            new KeyValuePair<int, string>(2, "Child")
        };

        /// <summary>
        /// Sends an edit request for the row selected on the current tab. If that tab has no
        /// selected row, or its type has no case below, no message is sent, but the column details
        /// are still rebuilt.
        /// </summary>
        private void ExecuteEditItem()
        {
            // A second request that arrives while any command is running is dropped here. Grid
            // requests routed through OnActionRequest are dropped the same way.
            if (_CommandInProgress)
            {
                return;
            }

            // The flag is set before UpdateCommands so bound commands such as CanChooseColumns
            // report false while this method runs.
            _CommandInProgress = true;
            this.UpdateCommands();

            try
            {
                // Cleared on every edit attempt, including ones where nothing is selected and no
                // message goes out.
                _subjectUpdatedExternally = false;
                // The view model for the current tab and whether GetPrimaryExternalID returned a
                // value are both passed to ExtractColumnDetails before the request is sent.
                SubjEditorViewVM aView = FindSupportedView(CurrentTabType);
                //Determine if this is a "Primary Subject".
                bool isPrimary = _DataService.GetPrimaryExternalID().HasValue;

                //Setup columns.
                ExtractColumnDetails(aView, isPrimary);

                // Each document-type tab sends RecordClass Document with the selected row's
                // DOCUMENTID and TEMPLATECODE. A null selection on that tab sends nothing.
                switch (CurrentTabType)
                {
                    case EChildListTabType.Censuses:
                        {
                            if (SelectedCensusItem != null)
                            {
                                // Census rows are opened as existing records, so IsNewItem is
                                // false here and in every later case.
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = SelectedCensusItem.DOCUMENTID,
                                    RecordType = SelectedCensusItem.TEMPLATECODE,
                                    IsNewItem = false,
                                });
                            }
                        }
                        break;

                    case EChildListTabType.Directories:
                        {
                            if (SelectedDirRegItem != null)
                            {
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = SelectedDirRegItem.DOCUMENTID,
                                    RecordType = SelectedDirRegItem.TEMPLATECODE,
                                    IsNewItem = false,
                                });
                            }
                        }
                        break;

                    case EChildListTabType.Civil:
                        {
                            if (SelectedCivilItem != null)
                            {
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = SelectedCivilItem.DOCUMENTID,
                                    RecordType = SelectedCivilItem.TEMPLATECODE,
                                    IsNewItem = false,
                                });
                            }
                        }
                        break;

                    case EChildListTabType.Communications:
                        {
                            if (SelectedCommsItem != null)
                            {
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = SelectedCommsItem.DOCUMENTID,
                                    RecordType = SelectedCommsItem.TEMPLATECODE,
                                    IsNewItem = false,
                                });
                            }
                        }
                        break;

                    case EChildListTabType.Generic:
                        {
                            if (SelectedGenericItem != null)
                            {
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = SelectedGenericItem.DOCUMENTID,
                                    RecordType = SelectedGenericItem.TEMPLATECODE,
                                    IsNewItem = false,
                                });
                            }
                        }
                        break;

                    case EChildListTabType.Religious:
                        // This case has no braces, unlike its neighbours, but it behaves the same
                        // way.
                        if (SelectedReligiousItem != null)
                        {
                            Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                            {
                                RecordClass = EOverlayScreenType.Document,
                                RecordID = SelectedReligiousItem.DOCUMENTID,
                                RecordType = SelectedReligiousItem.TEMPLATECODE,
                                IsNewItem = false,
                            });
                        }
                        break;

                    case EChildListTabType.Land:
                        {
                            if (SelectedLandItem != null)
                            {
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = SelectedLandItem.DOCUMENTID,
                                    RecordType = SelectedLandItem.TEMPLATECODE,
                                    IsNewItem = false,
                                });
                            }
                        }
                        break;

                    case EChildListTabType.News:
                        {
                            if (SelectedNewsItem != null)
                            {
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = SelectedNewsItem.DOCUMENTID,
                                    RecordType = SelectedNewsItem.TEMPLATECODE,
                                    IsNewItem = false,
                                });
                            }
                        }
                        break;

                    case EChildListTabType.Results:
                        {
                            if (SelectedBusinessItem != null)
                            {
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = SelectedBusinessItem.DOCUMENTID,
                                    RecordType = SelectedBusinessItem.TEMPLATECODE,
                                    IsNewItem = false,
                                });
                            }
                        }
                        break;

                    case EChildListTabType.Historical:
                        if (SelectedHistItem != null)
                        {
                            Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                            {
                                RecordClass = EOverlayScreenType.Document,
                                RecordID = SelectedHistItem.DOCUMENTID,
                                RecordType = SelectedHistItem.TEMPLATECODE,
                                IsNewItem = false,
                            });
                        }
                        break;

                    case EChildListTabType.Images:
                        {
                            if (SelectedImageItem != null)
                            {
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = SelectedImageItem.DOCUMENTID,
                                    RecordType = SelectedImageItem.TEMPLATECODE,
                                    IsNewItem = false,
                                });
                            }

                        }
                        break;

                    case EChildListTabType.Events:
                        {
                            // Event rows must also carry a DOCUMENTID greater than zero. A null, 0
                            // or negative id sends nothing. RecordType is sent as null rather than
                            // a template code.
                            if (SelectedEventItem != null && SelectedEventItem.DOCUMENTID.HasValue && (SelectedEventItem.DOCUMENTID ?? 0) > 0)
                            {
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = SelectedEventItem.DOCUMENTID,
                                    RecordType = null,
                                    IsNewItem = false,
                                });
                            }
                        }
                        break;

                    case EChildListTabType.Family:
                        {
                            // Same rule as events: a family row needs a DOCUMENTID above zero, and
                            // RecordType goes out as null.
                            if (SelectedFamilyItem != null && SelectedFamilyItem.DOCUMENTID.HasValue && (SelectedFamilyItem.DOCUMENTID ?? 0) > 0)
                            {
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = SelectedFamilyItem.DOCUMENTID,
                                    RecordType = null,
                                    IsNewItem = false,
                                });
                            }
                        }
                        break;

                    case EChildListTabType.Groups:
                        {
                            // Same rule again for group rows: the DOCUMENTID must be above zero,
                            // and RecordType is null.
                            if (SelectedGroupItem != null && SelectedGroupItem.DOCUMENTID.HasValue && (SelectedGroupItem.DOCUMENTID ?? 0) > 0)
                            {
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = SelectedGroupItem.DOCUMENTID,
                                    RecordType = null,
                                    IsNewItem = false,
                                });
                            }
                        }
                        break;

                    case EChildListTabType.Planning:
                        if (SelectedPlanningItem != null)
                        {
                            // Planning rows open the editor of their level. Any other level
                            // sends nothing.
                            switch (SelectedPlanningItem.LevelType)
                            {
                                // project
                                case ETemplateLevelType.Project:
                                    // Planning rows send their own ID rather than a DOCUMENTID,
                                    // and ProjectID and ResearchObjectiveID stay null. The record
                                    // class follows the level: Project goes to Project, Objective
                                    // to Objective and ResearchEvent to Task.
                                    Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                    {
                                        RecordClass = EOverlayScreenType.Project,
                                        RecordID = SelectedPlanningItem.ID,
                                        ProjectID = null,
                                        ResearchObjectiveID = null,
                                        RecordType = null,
                                        IsNewItem = false,
                                    });
                                    break;

                                // RO
                                case ETemplateLevelType.Objective:
                                    Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                    {
                                        RecordClass = EOverlayScreenType.Objective,
                                        RecordID = SelectedPlanningItem.ID,
                                        ProjectID = null,
                                        ResearchObjectiveID = null,
                                        RecordType = null,
                                        IsNewItem = false,
                                    });
                                    break;

                                // Task
                                case ETemplateLevelType.ResearchEvent:
                                    Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                    {
                                        RecordClass = EOverlayScreenType.Task,
                                        RecordID = SelectedPlanningItem.ID,
                                        ProjectID = null,
                                        ResearchObjectiveID = null,
                                        RecordType = null,
                                        IsNewItem = false,
                                    });
                                    break;
                            }

                        }
                        break;

                }

            }
            catch (Exception ex)
            {
                // The exception is logged and shown but not rethrown, so control always reaches
                // the reset after the catch. The flag is also cleared here before the dialog
                // appears.
                _CommandInProgress = false;
                // Writes an error-priority line naming the method before the full exception is
                // logged.
                LogUtil.Log("Error in SubjEditor: ExecuteEditItems.", Fenvalix.Common.ELogPriority.Error);
                LogUtil.LogException(ex);
                // Shows the exception to the user in a dialog. The method then carries on to
                // re-enable commands.
                _DialogService.ShowExceptionMessage("An error occurred.", "Notify support@helpdesk.example of this error.", ex, true, null);
            }

            // Runs on both the normal and the error path. Without it, every guarded command would
            // stay disabled.
            _CommandInProgress = false;
            this.UpdateCommands();
        }

        /// <summary>
        /// Only blocks column choosing while another command is running. The tab's item count is
        /// not checked.
        /// </summary>
        private bool CanChooseColumns()
        {
            return !_CommandInProgress;
        }

        /// <summary>
        /// Opens a modal column chooser for the current tab. On OK, each column's checkbox state
        /// becomes its visibility.
        /// </summary>
        private void ExecuteChooseColumns()
        {
            if (_CommandInProgress)
            {
                return;
            }

            _CommandInProgress = true;
            this.UpdateCommands();

            try
            {

                // The dialog is owned by the main window, and its DataContext is this view model,
                // so it binds directly to ColumnSettings. Checkbox edits go into IsChecked and
                // only take effect on OK.
                ColumnChooserView aView = new ColumnChooserView();
                aView.Owner = System.Windows.Application.Current.MainWindow;
                aView.DataContext = this;
                SubjEditorViewVM aModel = FindSupportedView(CurrentTabType);
                //Determine if this is a "Primary Subject".
                bool isPrimary = _DataService.GetPrimaryExternalID().HasValue;

                //Setup columns.
                ExtractColumnDetails(aModel, isPrimary);

                // ShowDialog blocks until the window closes. A null or false result, as on cancel,
                // leaves every Visible flag as it was.
                bool? result = aView.ShowDialog();

                if (result.GetValueOrDefault())
                {
                    // For example, a column the user unticked has IsChecked false, so its Visible
                    // becomes false. The whole collection is then re-announced, and
                    // RefreshDisplay(true) redraws it.
                    foreach (MainGridColumnSettings setting in this.ColumnSettings)
                    {
                        setting.Visible = setting.IsChecked;
                    }
                    RaisePropertyChanged("ColumnSettings");
                    RefreshDisplay(true);
                }

                if (aView != null)
                {
                    // Called after ShowDialog has returned, whatever the result.
                    aView.Close();
                }

                // Selections on these tabs are cleared after the dialog, even on cancel, so an
                // edit request sends nothing until a row is picked again. SelectedPlanningItem is
                // not in this list and keeps its value.
                SelectedCensusItem = null;
                SelectedDirRegItem = null;
                SelectedCivilItem = null;
                SelectedGenericItem = null;
                SelectedCommsItem = null;
                SelectedReligiousItem = null;
                SelectedLandItem = null;
                SelectedNewsItem = null;
                SelectedBusinessItem = null;
                SelectedHistItem = null;
                SelectedOtherItem = null;
                SelectedImageItem = null;
                SelectedEventItem = null;
                SelectedFamilyItem = null;
                SelectedGroupItem = null;
                SelectedLinkItem = null;

                // Re-binds each grid's ItemsSource so the grids pick up the new column visibility.
                RefreshSubjectEditorLists();


            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.Log("Error in SubjEditor: ExecuteChooseColumns.", Fenvalix.Common.ELogPriority.Error);
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred.", "Notify support@helpdesk.example of this error.", ex, true, null);
            }

            _CommandInProgress = false;
            this.UpdateCommands();
        }

        /// <summary>
        /// Also false when the current tab has no items. For example, an empty tab (count 0)
        /// disables best fit.
        /// </summary>
        private bool CanBestFitColumns() => !_CommandInProgress && GetItemsCount(CurrentTabType) > 0;

        /// <summary>
        /// Asks the grid of the current tab to size all of its columns. The guard pattern matches
        /// the other commands.
        /// </summary>
        private void ExecuteBestFitColumns()
        {
            if (_CommandInProgress)
            {
                return;
            }

            _CommandInProgress = true;
            this.UpdateCommands();

            try
            {
                // ListType Tabs together with ChildListType picks out which grid should respond.
                // BestFitAllColumns true asks for every column, not just a chosen one.
                Messenger.Default.Send<BestFitColumnsMessage>
                    (new BestFitColumnsMessage()
                    { 
                        ListType = EListControlTypes.Tabs, 
                        ChildListType = _CurrentTabType, 
                        BestFitAllColumns = true 
                    });
            }
            catch (Exception ex)
            {
                // Unlike the other catches, this one logs only the exception, with no line naming
                // the method.
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while arranging best fit for columns. ", "Contact Fenvalix support for assistance.", ex, true, null);
            }

            _CommandInProgress = false;
            this.UpdateCommands();
        }

        /// <summary>
        /// I'm adding this because winforms displays won;t reference a bound property correct and don't have their own refresh lists.
        /// </summary>
        private void RefreshSubjectEditorLists()
        {
            // Re-bind the ItemsSource
            foreach (SubjEditorViewVM aModel in SupportedViews)
            {
                // Only content whose exact runtime type is InfoGridView is handled. GetType
                // equality skips subclasses and other controls.
                if (aModel.TabContentControl != null && aModel.TabContentControl.GetType() == typeof(InfoGridView))
                {
                    // Clearing the ItemsSource binding and then setting it again from the view
                    // model's ItemsBinding makes the grid re-read its source.
                    System.Windows.Data.Binding itemsBinding = aModel.ItemsBinding;
                    // Clear and re-set
                    System.Windows.Data.BindingOperations.ClearBinding(((InfoGridView)aModel.TabContentControl).childInfoGrid, DataControlBase.ItemsSourceProperty);
                    ((InfoGridView)aModel.TabContentControl).childInfoGrid.SetBinding(DataControlBase.ItemsSourceProperty, itemsBinding);
                }
            }
        }

        /// <summary>
        /// Called to change the active view.
        /// </summary>
        /// <param name="newIndex"></param>
        public void ChangeActiveView(int newIndex, SubjTabModel tabItem)
        {
            // Get rid of any existing selections in happy details.
            if (_currentSupportedView != null && _currentSupportedView < SupportedViews.Count &&
                SupportedViews[(int)_currentSupportedView].View != null)
            {
                ((IDetailsPanel)SupportedViews[(int)_currentSupportedView].View).ReleaseSelections();
            }

            // Show the view that matches the tab's child list type.
            EChildListTabType  aChildTabType = tabItem.ChildListType;
            // By this point the previous view's selections have already been released, even if no
            // view matches the new tab. -1 stands for "not found".
            int aIdx = -1;

            // The loop does not stop at a match. If several views share a tab type, the last one
            // wins.
            for (int i = 0; i < SupportedViews.Count; i++)
            {
                if (aChildTabType == SupportedViews[i].ViewTabType)
                {
                    aIdx = i;
                }
            }
            if (aIdx > -1)
            {
                // Navigates first, then records the tab type and index. The stored index tells the
                // next call which view's selections to release. If nothing matched, CurrentTabType
                // and _currentSupportedView keep their old values.
                SupportedViews[aIdx].NavigateExecute();
                CurrentTabType = SupportedViews[aIdx].ViewTabType;
                _currentSupportedView = aIdx;
            }
        }


        /// <summary>
        /// Handle request from the grid.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnActionRequest(object sender, EventParamArgs e)
        {
            //Rather than look for a custom request we just use our general edit request.
            switch (CurrentTabType)
            {
                // Every tab type listed here goes through ExecuteEditItem. That method picks the
                // row from CurrentTabType, not from the sender grid. Any other tab type ignores
                // the request.
                case EChildListTabType.Censuses:
                case EChildListTabType.Civil:
                case EChildListTabType.Communications:
                case EChildListTabType.Directories:
                case EChildListTabType.Events:
                case EChildListTabType.Family:
                case EChildListTabType.Generic:
                case EChildListTabType.Groups:
                case EChildListTabType.Historical:
                case EChildListTabType.Images:
                case EChildListTabType.Land:
                case EChildListTabType.News:
                case EChildListTabType.Planning:
                case EChildListTabType.Results:
                case EChildListTabType.Religious:
                    ExecuteEditItem();
                    break;
            }
        }

        /// <summary>
        /// Called to register event monitors.
        /// </summary>
        public void RegisterEvents()
        {
            // Each call adds one OnActionRequest handler per InfoGridView. A second call without
            // UnregisterEvents in between adds duplicates, so each grid request would run
            // ExecuteEditItem twice.
            foreach (SubjEditorViewVM aModel in SupportedViews)
            {
                //Find the grid, if any.
                if (aModel.TabContentControl != null && aModel.TabContentControl.GetType() == typeof(InfoGridView))
                {
                    ((InfoGridView)aModel.TabContentControl).GridActionRequested += OnActionRequest;
                }
            }
        }

        /// <summary>
        /// Called to unregister event monitors.
        /// </summary>
        public void UnregisterEvents()
        {
            // A null SupportedViews list returns early, so this can run after the views are gone.
            // RegisterEvents has no such check.
            if (SupportedViews == null)
            {
                return;
            }

            // Removes the same handler RegisterEvents added, using the same exact-type test, so
            // both methods find the same grids.
            foreach (SubjEditorViewVM aModel in SupportedViews)
            {
                //Find the grid, if any.
                if (aModel.TabContentControl != null && aModel.TabContentControl.GetType() == typeof(InfoGridView))
                {
                    ((InfoGridView)aModel.TabContentControl).GridActionRequested -= OnActionRequest;
                }
            }
        }

        /// <summary>
        /// Called internally to measure the size of a sample text string.
        /// </summary>
        /// <param name="candidate"></param>
        /// <returns></returns>
        public Size MeasureString(string candidate)
        {
            // Lays out the text with the current culture, left-to-right flow, the view model's
            // Typeface and TypeFontSize, and DpiScale as pixels per DIP. The brush colour does not
            // change the size. An empty string measures zero width, and a null string makes
            // FormattedText throw.
            var formattedText = new FormattedText(candidate, CultureInfo.CurrentCulture, System.Windows.FlowDirection.LeftToRight, Typeface, TypeFontSize, System.Windows.Media.Brushes.Black, DpiScale);

            // Width and height are in device-independent units, as FormattedText reports them.
            return new System.Windows.Size(formattedText.Width, formattedText.Height);
        }

        /// <summary>
        /// Called when the view model is unloaded.
        /// </summary>
        public void Cleanup()
        {
            // Every command property is set to null, so controls bound to them lose their commands
            // and stop holding this view model through them.
            SaveSubjectCommand = null;
            CancelSubjectEditCommand = null;
            ExportRecordCommand = null;
            RunReportCommand = null;
            EditItemCommand = null;
            ChooseColumnsCommand = null;
            BestFitColumnsCommand = null;
            MoveEvtPersonDownCommand = null;
            MoveEvtPersonUpCommand = null;
            MoveFamMemberDownCommand = null;
            MoveFamMemberUpCommand = null;
            MoveFamilyDownCommand = null;
            MoveFamilyUpCommand = null;
            MoveEventDownCommand = null;
            MoveEventUpCommand = null;
            NewSubjectCommand = null;
            DeleteSubjectCommand = null;
            UnlinkDocSubjCommand = null;
            LinkDocSubjCommand = null;
            OpenEventMemoPopupCommand = null;
            OpenFamilyMemoPopupCommand = null;
            OtherSurnamesCommand = null;
            AddTargetCommand = null;
            EditTargetCommand = null;
            RemoveTargetCommand = null;
            CustomRowFilterCommand = null;
            LaunchSubjectURLCommand = null;

            // _resetSelector is set to true during cleanup.
            _resetSelector = true;
            if (_DropListCollection != null)
            {
                // Each inner drop list is emptied before the outer collection is cleared and the
                // property is set to null. A null _DropListCollection skips the clearing but still
                // reaches the assignment below.
                foreach (var list in _DropListCollection)
                    list.Clear();
                _DropListCollection.Clear();
            }
            DropListCollection = null;
        }

    }
}
