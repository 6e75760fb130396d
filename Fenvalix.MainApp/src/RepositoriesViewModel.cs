/*
 * Runs the repository list screen, which shows repositories either in a flat grid or in a
 * composite tree that can also hold source, document and subject rows. _CurrentListType decides
 * which selection is read: SelectedGridItem(s) for the grid, SelectedCompItem(s) for the tree.
 * Most commands do not act on the data directly. They send a Messenger message (edit, export,
 * report, filter state or a refresh string) for other parts of the program to handle. The
 * exceptions are deletion, which goes to _DataService, and merging, which opens a MergeWizardView
 * modally. SetupSupportedViews must fill SupportedViews in grid-then-composite order, because
 * SetContextMenuItems casts the entries by position.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Controls;
using System.Windows.Input;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.ReportService;
using DevExpress.Mvvm;
using DevExpress.Xpf.Spreadsheet;


namespace Fenvalix.MainApp {
    /// <summary>
    /// Specialises the generic navigated list view model for ReposListItemModel rows. Tree-mode
    /// code still checks each selected item's runtime type, because the composite view mixes
    /// several list item models.
    /// </summary>
    public class RepositoriesViewModel : NavigatedViewModel<ReposListItemModel>, INavigatedViewModel {
        /// <summary>
        /// All five services go straight to the base class; this constructor only sets the
        /// navigation identity of the screen.
        /// </summary>
        public RepositoriesViewModel(IDataService dataService, IFenvalixDialogService dialogService,
                                     IConfigService configService,
                                     IMediaService mediaService, IReportService reportService)
            : base(dataService, dialogService, configService, mediaService, reportService) {
            //Setup NavBarButton title
            _ThisViewDataType = EClzScreenTypes.Repositories;
            // NavClass is passed to the merge wizard in MergeItems. In MergeItems2 it also decides
            // which list-refresh strings are broadcast.
            NavClass = ENavigation_Class.ncRepository;
            NavTreeTitle = "Repositories";
            // This starting value lasts only until SetupDefaultOptionID runs, which sets it to a
            // matched index or to 0.
            DefaultOptionID = 1;
        }

        /// <summary>
        /// Adds nothing to the base behaviour; the override only forwards the call.
        /// </summary>
        public override void InvalidateCommands() {
            base.InvalidateCommands();
        }

        /// <summary>
        /// Merges the given repository rows through the modal wizard, then selects and optionally
        /// opens the surviving record. Every item is cast to ReposListItemModel, so this overload
        /// expects repository rows only. The refresh message and RefreshDataList run whenever Setup
        /// succeeds, whether or not a merge produced a record.
        /// </summary>
        protected override void MergeItems(ObservableCollection<object> items) {
            // The wizard receives REPOSITORYID values, not the generic ID. For example, three
            // selected rows with repository IDs 4, 9 and 12 give keys [4, 9, 12].
            var keys = new List<long>();
            // Prep the merge window with a list of ID#s.
            foreach (object item in items)
                keys.Add(((ReposListItemModel)item).REPOSITORYID);

            // Show Merge window
            var w = new MergeWizardView();
            // Owning the dialog by the main window keeps it modal over the application. Owner is
            // cleared again before Close at the end of the method.
            w.Owner = System.Windows.Application.Current.MainWindow;
            // When Setup returns false, no dialog is shown and no refresh is sent, but the window
            // is still detached and closed below.
            if (w.Setup(keys, NavClass)) {
                _ = w.ShowDialog();

                // A RecordID of zero or less means the wizard produced no surviving record, so
                // nothing is selected or opened.
                if (w.RecordID > 0) { 
                    // The lookup runs only when nothing is selected yet. An existing selection is
                    // kept as is, and the editor is opened for w.RecordID either way.
                    switch (_CurrentListType) {
                        case EListControlTypes.Grid: {
                            //have to refresh to see the new merged item
                            if (SelectedGridItem == null) {
                                // Linear scan for the first row whose REPOSITORYID equals the
                                // merged record's ID. If none matches, SelectedGridItem stays null
                                // and no editor request is sent.
                                foreach (var rep in GridItemsSet) {
                                    if (rep.REPOSITORYID == w.RecordID) {
                                        SelectedGridItem = rep;
                                        break;
                                    }
                                }
                            }
                            //then open editor window to display item.
                            if (SelectedGridItem != null && w.DisplayRecord)
                                Messenger.Default.Send(new EditRecordRequestMessage() {
                                    RecordClass = EOverlayScreenType.Repository,
                                    RecordID = w.RecordID,
                                    RecordType = null,
                                    IsNewItem = false
                                });
                            break;
                        }
                        // Tree mode uses SelectedCompItem. The editor is only requested when that
                        // item is a repository row, so a selected source, document or subject row
                        // blocks it.
                        case EListControlTypes.Tree: {
                            //have to refresh to see the new merged item
                            if (SelectedCompItem == null) {
                                // This scan walks GridItemsSet, the same collection the grid
                                // branch uses. It assigns the match to SelectedCompItem.
                                foreach (ReposListItemModel item in GridItemsSet) {
                                    if (item.GetType() == typeof(ReposListItemModel) && item.REPOSITORYID == w.RecordID) {
                                        SelectedCompItem = item;
                                        break;
                                    }
                                }
                            }

                            //then open editor window to display item.
                            if (SelectedCompItem != null && SelectedCompItem.GetType() == typeof(ReposListItemModel) && w.DisplayRecord)
                                Messenger.Default.Send(new EditRecordRequestMessage() {
                                    RecordClass = EOverlayScreenType.Repository,
                                    RecordID = w.RecordID,
                                    RecordType = null,
                                    IsNewItem = false
                                });
                            break;
                        }
                    }                    
                }
                // MsgMonitor listens for this exact string and answers with RefreshDisplay(false),
                // so any view model listening on the messenger also reloads.
                Messenger.Default.Send("REFRESH THE REPOSITORIES LIST");
                // Reloads the repository list through the data service, so merged-away records
                // disappear from GridItemsSet.
                RefreshDataList();
            }
            // Runs on both the success and the failed-Setup path, releasing the owner link before
            // the window closes.
            w.Owner = null;
            w.Close();
        }

        /// <summary>
        /// Merges a tree selection that may hold documents, subjects, sources or repositories. The
        /// record kind is taken from the runtime type of SelectedCompItems[0]. Every item in the
        /// list is then cast to that same type. After a successful merge the matching editor is
        /// opened and the relevant lists are told to refresh.
        /// </summary>
        protected override void MergeItems2(ObservableCollection<object> items) {
            var keys = new List<long>();
            // temp ends up holding the template code or subject type of the last item in the loop.
            // For example, documents with TEMPLATECODE 4, 4 and 7 leave temp = 7, which becomes
            // RecordType in the editor request.
            long? temp = null;
            // ncHome acts as a "no recognised type" marker. It survives only when the items list
            // is empty or the first selected item matches none of the four model types.
            var type = ENavigation_Class.ncHome;
            // Prep the merge window with a list of ID#s.
            foreach (object item in items) {
                // The type test reads SelectedCompItems[0], not the current item, so it repeats
                // the same branch on every pass. SelectedCompItems is only indexed inside the
                // loop, so an empty items list never reaches it.
                if (SelectedCompItems[0].GetType() == typeof(DocListItemModel)) {
                    temp = ((DocListItemModel)item).TEMPLATECODE;
                    keys.Add(((DocListItemModel)item).DOCUMENTID);
                    type = ENavigation_Class.ncDocument;
                } else if (SelectedCompItems[0].GetType() == typeof(SubjListItemModel)) {
                    temp = ((SubjListItemModel)item).SUBJECTTYPE;
                    keys.Add(((SubjListItemModel)item).SUBJECTID);
                    type = ENavigation_Class.ncSubject;
                } else if (SelectedCompItems[0].GetType() == typeof(SourceListItemModel)) {
                    temp = ((SourceListItemModel)item).SOURCETEMPLATECODE;
                    keys.Add(((SourceListItemModel)item).SOURCEID);
                    type = ENavigation_Class.ncSource;
                } else if (SelectedCompItems[0].GetType() == typeof(ReposListItemModel)) {
                    // Repositories have no template code, so temp stays null for them and
                    // RecordType is sent as null.
                    keys.Add(((ReposListItemModel)item).REPOSITORYID);
                    type = ENavigation_Class.ncRepository;
                }
            }

            // Returns before a wizard is created, so an unrecognised or empty selection shows
            // nothing.
            if (type == ENavigation_Class.ncHome) return;

            // Show Merge window
            var w = new MergeWizardView();
            w.Owner = System.Windows.Application.Current.MainWindow;
            // The wizard is told the record kind found above instead of NavClass, so it can merge
            // non-repository records from this screen.
            if (w.Setup(keys, type)) {
                _ = w.ShowDialog();

                if (w.RecordID > 0) {
                    // For documents, subjects and sources the grid selection is cleared, because
                    // those records are not grid rows here. Only the repository case searches
                    // GridItemsSet for the merged record.
                    switch (type) {
                        case ENavigation_Class.ncDocument: {
                            // The editor request carries temp as RecordType, so the document
                            // editor receives the template code gathered from the selection.
                            SelectedGridItem = null;
                            //then open editor window to display item.
                            if (w.DisplayRecord)
                                Messenger.Default.Send(new EditRecordRequestMessage() {
                                    RecordClass = EOverlayScreenType.Document,
                                    RecordID = w.RecordID,
                                    RecordType = temp,
                                    IsNewItem = false
                                });
                            break;
                        }
                        case ENavigation_Class.ncSubject: {
                            SelectedGridItem = null;
                            //then open editor window to display item.
                            if (w.DisplayRecord)
                                Messenger.Default.Send(new EditRecordRequestMessage() {
                                    RecordClass = EOverlayScreenType.Subject,
                                    RecordID = w.RecordID,
                                    RecordType = temp,
                                    IsNewItem = false
                                });
                            break;
                        }
                        case ENavigation_Class.ncSource: {
                            SelectedGridItem = null;
                            //then open editor window to display item.
                            if (w.DisplayRecord)
                                Messenger.Default.Send(new EditRecordRequestMessage() {
                                    RecordClass = EOverlayScreenType.Source,
                                    RecordID = w.RecordID,
                                    RecordType = temp,
                                    IsNewItem = false
                                });
                            break;
                        }
                        // Like the grid branch of MergeItems, except that the search always runs
                        // and replaces any existing SelectedGridItem when a match is found.
                        case ENavigation_Class.ncRepository: {
                            foreach (ReposListItemModel rlim in GridItemsSet) {
                                if (rlim.REPOSITORYID == w.RecordID) {
                                    SelectedGridItem = rlim;   
                                    break;
                                }
                            }                            
                            //then open editor window to display item.
                            if (SelectedGridItem != null && w.DisplayRecord)
                                Messenger.Default.Send(new EditRecordRequestMessage() {
                                    RecordClass = EOverlayScreenType.Repository,
                                    RecordID = w.RecordID,
                                    RecordType = null,
                                    IsNewItem = false
                                });
                            break;
                        }
                    }
                    // Unlike MergeItems, the reload and broadcasts happen only when RecordID > 0,
                    // so a cancelled wizard causes no refresh.
                    RefreshDataList();
                    // Each list is refreshed if it held the merged kind or if it is this screen's
                    // own kind. Merging documents from this screen (NavClass ncRepository)
                    // therefore sends both the documents and the repositories refresh strings.
                    if (type == ENavigation_Class.ncDocument || NavClass == ENavigation_Class.ncDocument)
                        Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
                    if (type == ENavigation_Class.ncSubject || NavClass == ENavigation_Class.ncSubject)
                        Messenger.Default.Send("REFRESH THE SUBJECTS LIST");
                    if (type == ENavigation_Class.ncSource || NavClass == ENavigation_Class.ncSource)
                        Messenger.Default.Send("REFRESH THE SOURCES LIST");
                    if (type == ENavigation_Class.ncRepository || NavClass == ENavigation_Class.ncRepository)
                        Messenger.Default.Send("REFRESH THE REPOSITORIES LIST");
                }
            }
            // Here the window is closed before its owner is cleared, the reverse of MergeItems.
            w.Close();
            w.Owner = null;
            w = null;
        }

        /// <summary>
        /// Collects the IDs of the selected rows and asks, through RunReportMessage, for a Special
        /// report over them with selections enabled. ApplyFilter passes on whether a filter is
        /// currently active.
        /// </summary>
        protected override void RunReportItem() {
            var spIDs = new List<long>();
            long templateGroup;

            switch (_CurrentListType) {
                case EListControlTypes.Grid: {
                    // A non-null but empty selection still sends a request, with an empty
                    // RecordSelections array.
                    if (SelectedGridItems != null) {
                        foreach (ReposListItemModel item in SelectedGridItems) {
                            // Reports use the generic ID property, whereas editing from the grid
                            // uses REPOSITORYID.
                            spIDs.Add(item.ID);
                        }
                        //build a report and display the result...
                        Messenger.Default.Send(new RunReportMessage() {
                            ForceAllRecords = false,
                            RecordSelections = spIDs.ToArray(),
                            ReportID = null,
                            EnableSelections = true,
                            ReportType = EReportTypes.Special,
                            ReportTemplateGroup = Constants.REPOS_REPORTS_GROUP,
                            ApplyFilter = _FilterActive
                        });
                    }
                    break;
                }
                // The report template group depends on the kind of the first selected item. IDs
                // are collected from every selected row, whatever its kind.
                case EListControlTypes.Tree: {
                    // if any items are selected....
                    //build a report and display the result...
                    if (SelectedCompItems != null) {
                        // templateGroup starts at zero, and EventDocLink and any unlisted model type leave it
                        // there, so the request goes out with template group 0.
                        templateGroup = 0L;
                        // ModelType is converted through int to EListModelType, so its numeric
                        // value must match an enum member for the switch to pick a group.
                        switch ((EListModelType)(int)((BaseListItemModel)SelectedCompItems[0]).ModelType) {
                            case EListModelType.repos: {
                                templateGroup = Constants.REPOS_REPORTS_GROUP;
                                break;
                            }
                            case EListModelType.source: {
                                templateGroup = Constants.SOURCE_REPORTS_GROUP;
                                break;
                            }
                            case EListModelType.document: {
                                templateGroup = Constants.INFOREC_REPORTS_GROUP;
                                break;
                            }
                            case EListModelType.subject: {
                                templateGroup = Constants.SUBJECT_REPORTS_GROUP;
                                break;
                            }
                            case EListModelType.DocMediaLink: {
                                templateGroup = Constants.PROJECT_REPORTS_GROUP;
                                break;
                            }
                            case EListModelType.PersonMediaLink: {
                                templateGroup = Constants.OBJECTIVE_REPORTS_GROUP;
                                break;
                            }
                            case EListModelType.EventSubjectLink: {
                                templateGroup = Constants.TASK_REPORTS_GROUP;
                                break;
                            }
                            case EListModelType.EventDocLink: {
                                break;
                            }
                        }
                        // Each row is read as BaseListItemModel, so mixed model types in one
                        // selection all contribute their ID.
                        foreach (BaseListItemModel row in SelectedCompItems) {
                            spIDs.Add(row.ID);
                        }
                        //build a report..
                        Messenger.Default.Send(new RunReportMessage() {
                            ForceAllRecords = false,
                            RecordSelections = spIDs.ToArray(),
                            ReportID = null,
                            EnableSelections = true,
                            ReportType = EReportTypes.Special,
                            ReportTemplateGroup = templateGroup,
                            ApplyFilter = _FilterActive
                        });
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Works out which record and record type the media viewer should open, then defers to the
        /// base implementation.
        /// </summary>
        protected override void OpenMediaViewer() {
            // Resetting first means a selection that matches no branch leaves 0, and the guard at
            // the end then skips the viewer instead of reusing the last record.
            _currentRecord = 0;
            switch (_CurrentListType) {
                case EListControlTypes.Grid: {
                    if (SelectedGridItem != null) {
                        _currentRecord = SelectedGridItem.REPOSITORYID;
                        _CurrentsDataRecordType = EDataRecordTypes.Repository;
                    }
                    break;
                }
                case EListControlTypes.Tree: {
                    if (SelectedCompItem != null) {
                        // Repository rows pass REPOSITORYID; source, document and subject rows
                        // pass the generic ID, each with its own EDataRecordTypes value.
                        if (SelectedCompItem.GetType() == typeof(ReposListItemModel)) {
                            _currentRecord = ((ReposListItemModel)SelectedCompItem).REPOSITORYID;
                            _CurrentsDataRecordType = EDataRecordTypes.Repository;
                        }
                        else if (SelectedCompItem.GetType() == typeof(SourceListItemModel)) {
                            _currentRecord = SelectedCompItem.ID;
                            _CurrentsDataRecordType = EDataRecordTypes.Source;
                        }
                        else if (SelectedCompItem.GetType() == typeof(DocListItemModel)) {

                            _currentRecord = SelectedCompItem.ID;
                            _CurrentsDataRecordType = EDataRecordTypes.InfoRecord;
                        }
                        else if (SelectedCompItem.GetType() == typeof(SubjListItemModel)) {
                            _currentRecord = SelectedCompItem.ID;
                            _CurrentsDataRecordType = EDataRecordTypes.Subject;
                        }
                    }
                    break;
                }
            }
            // Only positive record numbers open the viewer. With nothing selected, or an
            // unrecognised row type, the method does nothing.
            if (_currentRecord > 0)
                base.OpenMediaViewer();
        }

        /// <summary>
        /// Announces filter on/off state under the repository report group with a
        /// SpecialTemplateGroup of 0, so listeners can show the filter state for this screen.
        /// </summary>
        protected override void SendFilterActivityMessage(bool filterActive) { Messenger.Default.Send(new FilterActivityMessage() { FilterActive = filterActive, ReportTemplateGroupCode = Constants.REPOS_REPORTS_GROUP, SpecialTemplateGroup = 0 }); }

        /// <summary>
        /// Picks the list index of the search option saved in configuration, falling back to index
        /// 0.
        /// </summary>
        protected override void SetupDefaultOptionID() {
            // The saved setting is turned into an upper-case string. The comparison below ignores
            // case anyway, so the upper-casing does not change which item matches.
            string savedOption = _ConfigService.GetOptions().RepositorySearchDefault.ToString().ToUpper();
            if (_OptionItemList != null && _OptionItemList.Count > 0) {
                for (int i = 0; i < _OptionItemList.Count; i++) {
                    // The first option whose MappingName matches wins. For example, a saved value
                    // "Name" with MappingNames ["ID", "NAME", "NAME"] sets DefaultOptionID to 1.
                    if (string.Compare(_OptionItemList[i].MappingName, savedOption, StringComparison.OrdinalIgnoreCase) == 0) {
                        DefaultOptionID = i;
                        return;
                    }
                }
            }
            // Reached when the option list is null, empty or has no match, replacing the
            // constructor's initial value of 1.
            DefaultOptionID = 0;
        }

        /// <summary>
        /// Builds two menus. One is a short right-click menu placed directly on each view control.
        /// The other is the longer ContextMenuItems list, which carries captions, commands and key
        /// gestures for the ribbon and data view menus.
        /// </summary>
        protected override void SetContextMenuItems() {
            if (SupportedViews.Count > 0) {
                //set array of menu items for repository that call view methods...
                var gView = (MainGridView)SupportedViews[0].View;
                // Each view gets its own ContextMenu from GetCtrlContextMenuItems, so the grid and
                // composite views do not share menu or MenuItem instances.
                gView.ContextMenu = GetCtrlContextMenuItems();
                _ = gView.MainGrid;


                //use the same menu items for the ribbon and the dataview menu items array.
                ContextMenuItems = new List<ContextMenuItem>();
                // Each entry pairs a command with a display string in Gesture and the matching
                // GestureKey and GestureModifiers, so the shown text and the actual key binding
                // must be changed together.
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = "Edit Item"
                        , Command = EditItemCommand
                        , Gesture = "Ctrl+E"
                        , GestureKey = Key.E
                        , GestureModifiers = ModifierKeys.Control
                        , IsSeparator = false
                        , IsCheckable = false
                });
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = "Delete Item(s)"
                        , Command = DeleteItemCommand
                        , Gesture = "Delete"
                        , GestureKey = Key.Delete
                        , GestureModifiers = ModifierKeys.None
                        , IsSeparator = false
                        , IsCheckable = false
                });
                // Separator entries have an empty caption and no command; IsSeparator alone marks
                // them.
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = ""
                        , Command = null
                        , IsSeparator = true
                        , IsCheckable = false
                });
                // Sends an export request through ExportItem, which allows only one selected item
                // at a time.
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = "Export Item to Genealogy Programs"
                        , Command = ExportItemCommand
                        , Gesture = "Ctrl+X"
                        , GestureKey = Key.X
                        , GestureModifiers = ModifierKeys.Control
                        , IsSeparator = false
                        , IsCheckable = false
                });
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = "Generate Report"
                        , Command = RunReportCommand
                        , Gesture = "Ctrl+R"
                        , GestureKey = Key.R
                        , GestureModifiers = ModifierKeys.Control
                        , IsSeparator = false
                        , IsCheckable = false
                });
                // "All" and "Selected" Excel exports are separate commands bound to separate
                // gestures.
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = "Export All Items to Excel"
                        , Command = RunAllExcelCommand
                        , Gesture = "Ctrl+A"
                        , GestureKey = Key.A
                        , GestureModifiers = ModifierKeys.Control
                        , IsSeparator = false
                        , IsCheckable = false
                });
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = "Export Selected Item(s) to Excel"
                        , Command = RunSelectedExcelCommand
                        , Gesture = "Ctrl+S"
                        , GestureKey = Key.S
                        , GestureModifiers = ModifierKeys.Control
                        , IsSeparator = false
                        , IsCheckable = false
                });
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = ""
                        , Command = null
                        , IsSeparator = true
                });
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = "Merge Item(s)"
                        , Command = MergeItemsCommand
                        , Gesture = "Ctrl+M"
                        , GestureKey = Key.M
                        , GestureModifiers = ModifierKeys.Control
                        , IsSeparator = false
                        , IsCheckable = false
                });

                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = ""
                    , Command = null
                    , IsSeparator = true
                    , IsCheckable = false
                });
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = "View all linked media",
                    AltCaption = "Collect and view all linked media",
                    Command = OpenMediaViewCommand,
                    IsSeparator = false,
                    IsCheckable = false,
                    Gesture = "Ctrl+K",
                    GestureKey = Key.K,
                    GestureModifiers = ModifierKeys.Control
                });

                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = "Open Media Explorer",
                    AltCaption = "Open Media Explorer",
                    Command = MediaUseViewerCommand,
                    IsSeparator = false,
                    IsCheckable = false,
                    Gesture = "Ctrl+U",
                    GestureKey = Key.U,
                    GestureModifiers = ModifierKeys.Control
                });

                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = ""
                        ,
                    Command = null
                        ,
                    IsSeparator = true,
                    IsCheckable = false
                });
                // Checkable entries take their captions from base fields, and CheckProperty names
                // the property ("ShowToolBar", "ShowGroupBy") that holds the checked state, so
                // renaming that property breaks the binding.
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = _toolBarCaption,
                    AltCaption = _toolBarAltCaption,
                    Command = ShowToolbarCommand,
                    IsSeparator = false,
                    IsCheckable = true,
                    CheckProperty = "ShowToolBar"
                });
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = _groupByCaption,
                    AltCaption = _groupByAltCaption,
                    Command = ShowGroupByCommand,
                    IsSeparator = false,
                    IsCheckable = true,
                    CheckProperty = "ShowGroupBy"
                });
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = "Choose Columns to display",
                    Command = ChooseColumnsCommand,
                    Gesture = "Ctrl+L",
                    GestureKey = Key.L,
                    GestureModifiers = ModifierKeys.Control,
                    IsSeparator = false,
                    IsCheckable = false
                });
                ContextMenuItems.Add(new ContextMenuItem() {
                    Caption = "Apply Best Fit - All columns",
                    Command = BestFitColumnsCommand,
                    Gesture = "Ctrl+F",
                    GestureKey = Key.F,
                    GestureModifiers = ModifierKeys.Control,
                    IsSeparator = false,
                    IsCheckable = false
                });

            }
            
            //set menu items for composite view...
            if (SupportedViews.Count > 1) {
                // The composite view is expected at index 1. With only one supported view, it gets
                // no control menu.
                var compView = (CompositeView)SupportedViews[1].View;
                compView.ContextMenu = GetCtrlContextMenuItems();
            }
        }

        /// <summary>
        /// Builds a new three-item WPF ContextMenu on each call, with media explorer, column
        /// chooser and best-fit commands and no gestures.
        /// </summary>
        public ContextMenu GetCtrlContextMenuItems() {
            var returnMenu = new ContextMenu() {
                //add cmenu items for open media explorer,  choose column sets, best fit columns
                Items = { new MenuItem() {
                        Header = "Open Media Explorer"
                        , Command = MediaUseViewerCommand

                    }, new MenuItem() {
                        Header = "Choose Columns to display"
                        , Command = ChooseColumnsCommand

                    }, new MenuItem() {
                        Header = "Apply Best Fit - All columns"
                        , Command = BestFitColumnsCommand

                    }}
            };

            return returnMenu;
        }

        /// <summary>
        /// The order of these two Add calls is relied on by SetContextMenuItems, which casts index
        /// 0 to MainGridView and index 1 to CompositeView.
        /// </summary>
        protected override void SetupSupportedViews() {
            //populate supported views with instances of the view... 
            SupportedViews.Add(new ViewVM() { View = new MainGridView(), ViewDisplay = "ReposGridView", ViewType = typeof(MainGridView), ViewModelType = typeof(RepositoriesViewModel) });
            // Both views point back to this view model type, so one RepositoriesViewModel serves
            // the grid and the composite view.
            SupportedViews.Add(new ViewVM() { View = new CompositeView(), ViewDisplay = "ReposCompositeView", ViewType = typeof(CompositeView), ViewModelType = typeof(RepositoriesViewModel) });
        }

        /// <summary>
        /// The base handler runs first. The repository list then reloads only for its own refresh
        /// string, which the merge methods also send.
        /// </summary>
        protected override void MsgMonitor(string action) {
            base.MsgMonitor(action);
            // The match is exact and case-sensitive, so the string must stay identical to the ones
            // sent in MergeItems and MergeItems2.
            if (action == "REFRESH THE REPOSITORIES LIST") {
                RefreshDisplay(false);
            }            
        }

        /// <summary>
        /// The grid rows come straight from the data service's repository list, not from a copy
        /// kept here.
        /// </summary>
        protected override ObservableCollection<ReposListItemModel> GetGridList() { return _DataService.GetRepositoryGridList(); }


        /// <summary>
        /// Reloads the data service's repository list for the current list type and signals the
        /// change to bindings, with a busy indicator shown during the call.
        /// </summary>
        protected override void RefreshDataList() {
            SetBusyIndicator(true,  true, "Loading Data...");
            // _CurrentListType is passed along, so the reload can depend on whether the grid or
            // the tree is active.
            _DataService.RefreshRepositoryGridList(_CurrentListType);
            // Raising the change for GridItemsSet makes bound views read the refreshed collection
            // again.
            RaisePropertyChanged("GridItemsSet");
            // Hides the busy indicator; the message text matches the one set above.
            SetBusyIndicator(false, true, "Loading Data...");
        }

     
        /// <summary>
        /// Grid and Tree both allow a new item only when _SelectedTreeItem is set. Any other list
        /// type returns false.
        /// </summary>
        protected override bool CanExecuteNewItem() {
            switch (_CurrentListType) {
                case EListControlTypes.Grid: {
                    // The grid case reads the tree selection field, not SelectedGridItem.
                    return _SelectedTreeItem != null;
                }
                case EListControlTypes.Tree: {
                    return _SelectedTreeItem != null;
                            }
                // Covers list types other than Grid and Tree; new items are disabled for them.
                default: {
                    return false;
                }
            }
        }

        /// <summary>
        /// Sends an ExportRecordRequestMessage for one selected record, together with its last
        /// export and update dates. Multiple selections are refused with a warning.
        /// </summary>
        protected override void ExportItem() {
            switch (_CurrentListType) {
                case EListControlTypes.Grid: {
                    if (SelectedGridItem != null) {
                        // The check runs only when a current item exists. Two or more selected
                        // rows show the warning and stop before any message is sent.
                        if (SelectedGridItems.Count > 1) {
                            _DialogService.ShowWarningMessage("Only one item can be exported at a time.", 
                                "Selection Warning");
                                    return;
                        }
                        Messenger.Default.Send(new ExportRecordRequestMessage() {
                            RecordClass = EOverlayScreenType.Repository,
                            RecordID = SelectedGridItem.ID,
                            RecordType = null,
                            LastExport = SelectedGridItem.ExportDate,
                            LastUpdate = SelectedGridItem.UPDATEDDATE
                        });
                    }
                    break;
                }
                case EListControlTypes.Tree: {
                    if (SelectedCompItem != null) {
                        if (SelectedCompItems.Count > 1) {
                            _DialogService.ShowWarningMessage("Only one item can be exported at a time.", 
                                "Selection Warning");
                            return;
                        }
                        // Each tree row type maps to its own overlay class. Sources and documents
                        // also send their template code as RecordType.
                        if (SelectedCompItem.GetType() == typeof(ReposListItemModel)) {
                            Messenger.Default.Send(new ExportRecordRequestMessage() {
                                RecordClass = EOverlayScreenType.Repository,
                                RecordID = SelectedCompItem.ID,
                                RecordType = null,
                                LastExport = ((ReposListItemModel)SelectedCompItem).ExportDate,
                                LastUpdate = ((ReposListItemModel)SelectedCompItem).UPDATEDDATE
                            });
                        } else if (SelectedCompItem.GetType() == typeof(SourceListItemModel)) {
                            Messenger.Default.Send(new ExportRecordRequestMessage() {
                                RecordClass = EOverlayScreenType.Source,
                                RecordID = SelectedCompItem.ID,
                                RecordType = ((SourceListItemModel)SelectedCompItem).SOURCETEMPLATECODE,
                                LastExport = ((SourceListItemModel)SelectedCompItem).ExportDate,
                                LastUpdate = ((SourceListItemModel)SelectedCompItem).UPDATEDDATE
                            });
                        } else if (SelectedCompItem.GetType() == typeof(DocListItemModel)) {
                            Messenger.Default.Send(new ExportRecordRequestMessage() {
                                RecordClass = EOverlayScreenType.Document,
                                RecordID = SelectedCompItem.ID,
                                RecordType = ((DocListItemModel)SelectedCompItem).TEMPLATECODE,
                                LastExport = ((DocListItemModel)SelectedCompItem).ExportDate,
                                LastUpdate = ((DocListItemModel)SelectedCompItem).UPDATEDDATE
                            });
                        } else if (SelectedCompItem.GetType() == typeof(SubjListItemModel)) {
                            // Only subjects with SUBJECTTYPE 1 are sent for export. Any other
                            // subject type shows the warning below and sends nothing.
                            if (((SubjListItemModel)SelectedCompItem).SUBJECTTYPE == 1L) {

                                Messenger.Default.Send(new ExportRecordRequestMessage() {
                                    RecordClass = EOverlayScreenType.Subject,
                                    RecordID = SelectedCompItem.ID,
                                    RecordType = ((SubjListItemModel)SelectedCompItem).SUBJECTTYPE,
                                    LastExport = ((SubjListItemModel)SelectedCompItem).ExportDate,
                                    LastUpdate = ((SubjListItemModel)SelectedCompItem).UPDATEDDATE
                                });
                            }   else {
                                // This warning is shown only for non-type-1 subjects; other
                                // unrecognised row types fall through silently.
                                _DialogService.ShowWarningMessage("Only people can be exported, not businesses or real estate.", 
                                    "Invalid Request Warning" );                                
                            }
                        }
                    }
                    break;
                }
                    
            }
        }

        /// <summary>
        /// A new repository is requested with no record ID or type; IsNewItem tells the editor to
        /// create one.
        /// </summary>
        protected override void AddNewItem() { Messenger.Default.Send(new EditRecordRequestMessage() { RecordClass = EOverlayScreenType.Repository, RecordID = null, RecordType = null, IsNewItem = true }); }

        /// <summary>
        /// Opens the editor for the current selection. In the grid it is always a repository; in
        /// the tree the overlay class and RecordType follow the selected row type.
        /// </summary>
        protected override void EditExistingItem() {
            switch (_CurrentListType) {
                case EListControlTypes.Grid: {
                    if (SelectedGridItem != null) {
                        // The grid path sends REPOSITORYID, while the tree path below sends the
                        // generic ID.
                        Messenger.Default.Send(new EditRecordRequestMessage() {
                            RecordClass = EOverlayScreenType.Repository,
                            RecordID = SelectedGridItem.REPOSITORYID,
                            RecordType = null,
                            IsNewItem = false
                        });
                    }
                    break;
                }
                case EListControlTypes.Tree: {
                    if (SelectedCompItem != null) {

                        // Matching is by exact runtime type, so subclasses of these models fall
                        // through without opening anything.
                        if (SelectedCompItem.GetType() == typeof(ReposListItemModel)) {
                            Messenger.Default.Send(new EditRecordRequestMessage() {
                                RecordClass = EOverlayScreenType.Repository,
                                RecordID = SelectedCompItem.ID,
                                RecordType = null,
                                IsNewItem = false
                            });
                        } else if (SelectedCompItem.GetType() == typeof(SourceListItemModel)) {
                            Messenger.Default.Send(new EditRecordRequestMessage() {
                                RecordClass = EOverlayScreenType.Source,
                                RecordID = SelectedCompItem.ID,
                                RecordType = ((SourceListItemModel)SelectedCompItem).SOURCETEMPLATECODE,
                                IsNewItem = false
                            });
                        } else if (SelectedCompItem.GetType() == typeof(DocListItemModel)) {
                            Messenger.Default.Send(new EditRecordRequestMessage() {
                                RecordClass = EOverlayScreenType.Document,
                                RecordID = SelectedCompItem.ID,
                                RecordType = ((DocListItemModel)SelectedCompItem).TEMPLATECODE,
                                IsNewItem = false
                            });
                        } else if (SelectedCompItem.GetType() == typeof(SubjListItemModel)) {
                            Messenger.Default.Send(new EditRecordRequestMessage() {
                                RecordClass = EOverlayScreenType.Subject,
                                RecordID = SelectedCompItem.ID,
                                RecordType = ((SubjListItemModel)SelectedCompItem).SUBJECTTYPE,
                                IsNewItem = false
                            });
                        }
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Deletes one repository, first asking for confirmation when sources still link to it.
        /// totalCount is the number of items in the current delete batch.
        /// </summary>
        protected override void DeleteItem(object item, int totalCount) {
            if (item == null)
                return;

            // Both list types use the same as-cast, so non-repository tree rows give null and are
            // skipped without a message.
            ReposListItemModel selectedItem = null;

            switch (_CurrentListType) {
                case EListControlTypes.Grid: {
                    selectedItem = item as ReposListItemModel;
                    break;
                }
                case EListControlTypes.Tree: {
                    selectedItem = item as ReposListItemModel;
                    break;
                }
            }
            // A null here covers rows of any other model type; nothing is deleted for them.
            if (selectedItem == null) return;

            bool deleteThis = true;

            // The linked-source count decides whether to prompt. With no links, deleteThis stays
            // true and the repository is deleted without asking.
            List<SourceListItemModel> rl = _DataService.GetSourcesByRepository(selectedItem);
            if (rl.Count > 0) {
                deleteThis = false;
                string s = string.Format("This repository is linked to {0} sources(s).", rl.Count.ToString());
                s += Environment.NewLine + "Deleting this repository will delete these links.";
                s += Environment.NewLine + "Continue to delete this repository?";
                // In a batch of more than one, the dialog shows a checkbox through the shared
                // msgCheckBoxData field, which offers to reuse the answer for the remaining
                // repositories.
                if (totalCount > 1) {
                    msgCheckBoxData.CheckBoxText = "Use same answer for all other remaining repositories";
                    // Answering No leaves deleteThis false. For example, a repository linked to 3
                    // sources whose prompt is declined is not deleted.
                    if (_DialogService.ShowYesNoChkBoxMessage(s, "Warning Message", msgCheckBoxData))
                        deleteThis = true;
                } else if (_DialogService.ShowYesNoMessage(s, "Warning Message"))
                    deleteThis = true;
            }
            // The delete goes through the data service by REPOSITORYID; this method does not
            // refresh the list itself.
            if (deleteThis) {
                _DataService.DeleteRepository(selectedItem.REPOSITORYID);
            }
        }

        // return the ListIndex value for the ReposListItemModel with the given _ID value.
        public override int GetListIndex(object o) {
            // Linear scan comparing REPOSITORYID. For rows with IDs 10, 20 and 30, an item with ID
            // 20 returns 1.
            for (int i = 0; i < GridItemsSet.Count; i++) {
                if (GridItemsSet[i].REPOSITORYID == ((ReposListItemModel)o).REPOSITORYID) {
                    return i;
                }
            }
            // -1 means the item is not in GridItemsSet.
            return -1;
        }
    
        /// <summary>
        /// A null item gives -1; otherwise the result is the repository's REPOSITORYID.
        /// </summary>
        protected override long GetIDNumber(object o) { return o == null ? -1 : (o as ReposListItemModel).REPOSITORYID; }


        /// <summary>
        /// Builds the default column layout for the composite view, with no default sort entries.
        /// </summary>
        protected override MainGridSettings GetDefaultCompositeColumnSettings() {
            //full set of main grid columns for composite view
            var columns = new List<MainGridColumnSettings>();
            var sortSettings = new List<GridSortSettings>();
            var returnResults = new MainGridSettings();
            // Columns and SortDescriptions are attached before they are filled. The lists are
            // shared by reference, so the Add calls below appear in the returned settings.
            returnResults.Columns = columns;
            returnResults.SortDescriptions = sortSettings;

            // The generic COLUMN0 to COLUMN3 fields have two-line headers that pair a repository
            // label with a parenthesised source label. Every column here with Custom SortMode has
            // a non-zero SortComparerType, and every Default column has 0.
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "Repository ID" + Environment.NewLine + "(Personal File #)",
                FieldName = "COLUMN0",
                Width = 115,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 0,
                SortComparerType = 6,
                Visible = true,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 0,
                PositionIndex = 0,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "Repository Name" + Environment.NewLine + "(Source Title)",
                FieldName = "COLUMN1",
                Width = 300,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 0,
                SortComparerType = 0,
                Visible = true,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 1,
                PositionIndex = 1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "Address" + Environment.NewLine + "(Source Author)",
                FieldName = "COLUMN2",
                Width = 250,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 0,
                SortComparerType = 0,
                Visible = true,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 2,
                PositionIndex = 2,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "Location" + Environment.NewLine + "(Source Name)",
                FieldName = "COLUMN3",
                Width = 300,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 0,
                SortComparerType = 0,
                Visible = true,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 3,
                PositionIndex = 3,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });
            // Hidden columns are given PositionIndex -1; only visible columns get positions 0 to
            // 4.
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "Description",
                FieldName = "DESCRIPTION",
                Width = 250,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 0,
                SortComparerType = 0,
                Visible = false,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 4,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "Home URL",
                FieldName = "FILENAME",
                Width = 150,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 0,
                SortComparerType = 0,
                Visible = true,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 5,
                PositionIndex = 4,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "Alternate ID",
                FieldName = "ALTERNATEID",
                Width = 130,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 0,
                SortComparerType = 1,
                Visible = false,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 6,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "External ID (RIN)",
                FieldName = "RIN",
                Width = 135,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 2,
                SortComparerType = 0,
                Visible = false,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 7,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "User ID/ Reference",
                FieldName = "USERID",
                Width = 135,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 7,
                Visible = false,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 8,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "Ancestral File No.",
                FieldName = "AFN",
                Width = 125,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 0,
                Visible = false,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 9,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "FamilySearch Family Tree ID",
                FieldName = "FSFT",
                Width = 130,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 0,
                SortComparerType = 0,
                Visible = false,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 10,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });
            // This column is drawn as an image, using CtrlType Image, instead of text.
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "User Rating",
                FieldName = "USERRATING",
                Width = 100,
                TextAlignment = System.Windows.TextAlignment.Center,
                ToolPanelConditionType = 2,
                SortComparerType = 0,
                Visible = true,
                CtrlType = EInfoControlType.Image,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 11,
                PositionIndex = 4,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });
            // The date columns bind to string fields and use Custom sorting with comparer type 5,
            // so the order is decided by that comparer rather than by plain string order.
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "Date Updated",
                FieldName = "UpdatedDateStr",
                Width = 120,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 1,
                SortComparerType = 5,
                Visible = false,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 12,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });
            columns.Add(new MainGridColumnSettings() {
                HeaderText = "Export Date",
                FieldName = "ExportDateStr",
                Width = 120,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 1,
                SortComparerType = 5,
                Visible = false,
                CtrlType = EInfoControlType.Text,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 13,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });
            // The returned settings hold 14 columns with ColumnID 0 to 13.
            return returnResults;
        }
    }
}
