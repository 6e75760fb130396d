/*
 * Supplies the data and behaviour for the objective selection grid. It loads the objectives list
 * from the data service and shows it in a single MainGridView created by GetGridView. Rows flagged
 * HIDDEN are filtered out unless ShowHidden is set. Chosen rows are reported by sending
 * AddLinkObjectiveMessage rather than being linked here. GetGridView must be called before the
 * list-refresh, column and context-menu overrides, which all read SupportedViews[0].
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Controls;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Xpf.Printing;
using System.Windows;

namespace Fenvalix.MainApp
{
    public class ObjectiveSelectorViewModel : NavigatedViewModel<PlanningListItemModel>, INavigatedViewModel
    {
        bool _ShowHidden;
        bool _closed;
        #region External property handlers
        /// <summary>
        /// Setting this also passes the window to the dialog service as its owner window. The views
        /// reset it to null when they close.
        /// </summary>
        public Window DialogOwnerWindow
        {
            get { return _dialogOwnerWindow; }
            set
            {
                _dialogOwnerWindow = value;
                _DialogService.SetOwnerWindow(_dialogOwnerWindow);
            }
        }
        Window _dialogOwnerWindow;
        public DelegateCommand LinkObjectiveCommand { get; set; }
        /// <summary>
        /// Each set sends SetShowHiddenMessage for the Objectives tab and the Objective editor
        /// context, then raises the change notification, even when the value is unchanged.
        /// </summary>
        public bool ShowHidden
        {
            get { return _ShowHidden; }
            set
            {
                _ShowHidden = value;
                Messenger.Default.Send<SetShowHiddenMessage>( new SetShowHiddenMessage() {  ChildListType = EChildListTabType.Objectives, EditorContext = EEditorContext.Objective, ShowHidden=this._ShowHidden } );
                RaisePropertyChanged("ShowHidden");
            }
        }
        #endregion
        /// <summary>
        /// Implementation of the objective selection process.  
        /// </summary>
        /// <param name="dataService"></param>
        public ObjectiveSelectorViewModel( IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService, Fenvalix.ReportService.IReportService reportService)
            : base(dataService, dialogService, configService, mediaService, reportService)
        {
            // Fixes the base class to planning data, research navigation and a grid list with no
            // tree column settings, then loads the navigation data.
            _ThisViewDataType = EClzScreenTypes.Planning;
            NavClass = ENavigation_Class.ncResearch;
            _CurrentListType = EListControlTypes.Grid;
            _TreeColSettings = null;
            LinkObjectiveCommand = new DelegateCommand(ExecuteLinkSubjects, CanExecuteLinkSubjects);
            GetNavData(true);
         }

        /// <summary>
        /// Navigate to the view of all objectives.
        /// </summary>
        public void NavigateView()
        {
            // If no navigation entry matches the two constants, the tree item is marked as
            // unselected before ProcessViewNavigation runs.
            _SelectedTreeItem = FindNavTreeModel(Constants.PLANNING_LINKS, Constants.OBJECTIVE_SELECTOR_LIST);
            _IsTreeItemSelected = _SelectedTreeItem != null;
            ProcessViewNavigation();
        }

        private bool CanExecuteLinkSubjects()
        {
            // The view's link button and Return key check this before executing the link command.
            return SelectedGridItems.Count > 0;
        }

        private void ExecuteLinkSubjects()
        {
            // The selected rows travel in the message, and whichever recipient handles
            // AddLinkObjectiveMessage does the linking.
            AddLinkObjectiveMessage msg = new AddLinkObjectiveMessage();
            msg.SelectedGridItems = SelectedGridItems;
            Messenger.Default.Send<AddLinkObjectiveMessage>( msg );
        }

        public override void InvalidateCommands()
        {
            base.InvalidateCommands();
        }

        /// <summary>
        /// The composite toggle is always disabled for this selector.
        /// </summary>
        public override bool CanDoToggleCompositeCommand()
        {
            return false;
        }

        protected override void RefreshDataList()
        {
            // The list rebuild is bracketed by BeginInit and EndInit on the first view, and
            // GridItemsSet is raised only after the new list is stored.
            SetBusyIndicator(true, false, "Loading Data...");
            SupportedViews[0].View.BeginInit();
            _listItems = _DataService.BuildObjectivesList( _CurrentListType );
            SupportedViews[0].View.EndInit();
            RaisePropertyChanged("GridItemsSet");
            SetBusyIndicator(false, false, "Loading Data...");
        }

        public override void FilterRecords( RowFilterArgs args )
        {
            // A row is hidden only when ShowHidden is false and its HIDDEN value's text equals
            // "true" in any case. "True" hides the row, while null, "false" or "1" leave its
            // visibility unchanged.
            var hiddenObj = GetCellValue(args.Item, "HIDDEN");
            if ( hiddenObj != null && ShowHidden==false && String.Equals(hiddenObj.ToString(), "true", StringComparison.OrdinalIgnoreCase ))
            {
                args.Visible = false;
            }

        }

        // The objective selector has one View type
        public MainGridView GetGridView()
        {
            // Each call appends another view, but the first entry is what is returned, so only the
            // first call's grid is used.
            SupportedViews.Add(
                   new ViewVM()
                   {
                       View = new MainGridView() as UserControl,
                       ViewDisplay = "ObjSelectorView",
                       ViewType = typeof(MainGridView),
                       ViewModelType = typeof(PlanningViewModel),
                   });

            return SupportedViews[0].View as MainGridView;
        }

        public void ClearGridView()
        {
            _SelectedTreeItem = null;
            _IsTreeItemSelected = false;
            if (SupportedViews != null && SupportedViews.Count > 0)
            {
                SupportedViews[0] = null;
            }
            if (SupportedViews != null) SupportedViews.Clear();
        }

        /// <summary>
        /// Sets two menus. One is a plain WPF context menu placed directly on the grid. The other
        /// is a ContextMenuItems list of four entries, whose first two are checkable toggles bound
        /// to ShowToolBar and ShowGroupBy.
        /// </summary>
        protected override void SetContextMenuItems()
        {
            (SupportedViews[0].View as MainGridView).MainGrid.ContextMenu = GetCtrlContextMenuItems();

            ContextMenuItems = new System.Collections.Generic.List<ContextMenuItem>();
            ContextMenuItems.Add(new ContextMenuItem() { Caption = _toolBarCaption, AltCaption = _toolBarAltCaption, Command = base.ShowToolbarCommand, IsSeparator = false, IsCheckable = true, CheckProperty = "ShowToolBar" });
            ContextMenuItems.Add(new ContextMenuItem() { Caption = _groupByCaption, AltCaption = _groupByAltCaption, Command = base.ShowGroupByCommand, IsSeparator = false, IsCheckable = true, CheckProperty = "ShowGroupBy" });
            ContextMenuItems.Add(new ContextMenuItem() { Caption = "Choose Columns to display", Command = ChooseColumnsCommand, IsSeparator = false });
            ContextMenuItems.Add(new ContextMenuItem() { Caption = "Apply Best Fit - All columns", Command = BestFitColumnsCommand, IsSeparator = false, IsCheckable = false });
        }

 
        public System.Windows.Controls.ContextMenu GetCtrlContextMenuItems()
        {
            System.Windows.Controls.ContextMenu contextMenu = new System.Windows.Controls.ContextMenu() 
                {  Items = { 
                    new System.Windows.Controls.MenuItem { Header = "Choose Columns to display",Command = ChooseColumnsCommand },
                    new System.Windows.Controls.MenuItem { Header = "Apply Best Fit - All columns", Command = BestFitColumnsCommand}
                } 
            };
            
            return contextMenu;
        }

        protected override void SetupGridColumns()
        {
            if (SupportedViews.Count > 0)
            {
                // Expects _SelectedTreeItem to be set, as NavigateView does. When the item has
                // neither custom nor default columns, the user is told and nothing is set up.
                if (String.IsNullOrEmpty(_SelectedTreeItem.CustomGridColumns) && String.IsNullOrEmpty(_SelectedTreeItem.DefaultGridColumns))
                {
                    LogUtil.Log($"There are no column settings available for template or group type: {_SelectedTreeItem.Caption}.", ELogPriority.Information);
                    _DialogService.ShowErrorMessage("There are no column settings available for this template or group type.", "Display Error");
                    return;
                }
                // Custom settings are rebuilt and saved on the tree item when they are missing or
                // when no grid column settings are loaded.
                if (String.IsNullOrEmpty(_SelectedTreeItem.CustomGridColumns) || _GridColSettings.Count == 0)
                {
                    _SelectedTreeItem.CustomGridColumns = UpdateGridColumnSettings();
                }
                MainGridView mgv = (MainGridView)SupportedViews[0].View;
                if (mgv != null)
                {
                    // The second argument is whether the data service has a primary external ID.
                    // Sorting is applied only if sort settings exist.
                    mgv.SetupGridColumns(_GridColSettings, _DataService.GetPrimaryExternalID().HasValue, true);
                    if (_GridSortSettings != null)
                    {
                        mgv.SetupGridSorting(_GridSortSettings);
                    }
                    mgv.MyScreenType = _ThisViewDataType;
                }
            }
        }

        protected override ObservableCollection<PlanningListItemModel> GetGridList()
        {
            return _DataService.BuildObjectivesList( _CurrentListType );
        }

        public override int GetListIndex( object o )
        {
            // A linear search by RESEARCHOBJECTIVEID that returns -1 when nothing matches. Because
            // the IDs are nullable, an item with a null ID matches an object whose ID is also
            // null.
            for (int i = 0; i < GridItemsSet.Count; ++i)
            {
                if (GridItemsSet[i].RESEARCHOBJECTIVEID == (o as PlanningListItemModel).RESEARCHOBJECTIVEID)
                {
                    return i;
                }

            }
            return -1;
        }

        protected override long GetIDNumber(object o)
        {
            // Null input gives -1, while an item whose ID is null gives 0 through
            // GetValueOrDefault.
            if ( o==null )
            {
                return -1;
            }
            return (o as PlanningListItemModel).RESEARCHOBJECTIVEID.GetValueOrDefault();
        }

        protected override Fenvalix.Common.MainGridSettings GetDefaultCompositeColumnSettings()
        {
            List<MainGridColumnSettings> msInc = new List<MainGridColumnSettings>();
            List<GridSortSettings> sinc = new List<GridSortSettings>();
            return new MainGridSettings() { Columns = msInc, SortDescriptions = sinc };
        }

        /// <summary>
        /// Links the current selection and closes the grid's window with a true result at most
        /// once. This flag is separate from the view's own _closed.
        /// </summary>
        protected override void OnActionRequest( object sender, EventParamArgs e )
        {
            ExecuteLinkSubjects();

            Window dialogOwnerWindow = Window.GetWindow( SupportedViews[0].View );
            if (_closed == false)
            {
                _closed = true;
                dialogOwnerWindow.DialogResult = true;
            }

        }

        public override void Cleanup()
        {
            // Column details are saved before the grid views are cleared, and the cached list is
            // emptied and released last.
            SaveColumnDetails();
            UnregisterEvents();
            base.Cleanup();

            ClearGridView();
            if (_listItems != null)
            {
                _listItems.Clear();
                _listItems = null;
            }
        }

 
    }
}
