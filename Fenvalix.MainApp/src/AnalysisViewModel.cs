/*
 * Runs the analysis screen, which pairs a pivot grid of records for the selected analysis layout
 * with a drill-down tree grid that lists the records behind one focused pivot cell. When an
 * analysis is selected, RefreshDisplay rebuilds the pivot fields from the saved layout text, or
 * from GetFields when there is none. RefreshPivotData and GetData load the rows from the analysis
 * service according to the layout's group class. Drill-down rows come from SourceCellList:
 * BuildDrillDownItemsSet turns them into display rows and GetChildRecords expands each node when
 * it is opened, while _drillDownSelections keeps the focused cell for each analysis so it can be
 * restored later. Layout commands copy, rename, reorder and delete layouts in the navigation tree
 * and save each change, and the code relies on SupportedViews[0] being the pivot view and
 * SupportedViews[1] the drill-down view.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.ReportService;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Native;
using DevExpress.Xpf.Dialogs;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.PivotGrid;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;

namespace Fenvalix.MainApp
{
	public partial class AnalysisViewModel : NavigatedViewModel<AnalysisPivotItemModel>, INavigatedViewModel
	{
		/// <summary>
		/// Analysis data source. GetData pulls the pivot rows from it, and GetChildRecords asks it
		/// for the child rows of a drill-down node when that node is expanded.
		/// </summary>
		protected IAnalysisService _AnalysisService;
		/// <summary>
		/// Backing value for HighlightZeroValues. It starts as true, so zero highlighting is on
		/// until something turns it off.
		/// </summary>
		private bool _highlightZeroValues = true;

		private IEnumerable<FormatConditionItem> _formatConditionsSource;
		public IEnumerable<FormatConditionItem> FormatConditionsSource
		{
			get { return _formatConditionsSource; }
			set
			{
				_formatConditionsSource = value;
				RaisePropertiesChanged("FormatConditionsSource");
			}
		}

		private IEnumerable<string> _groupsSource;
		public IEnumerable<string> GroupsSource
		{
			get { return _groupsSource; }
			set
			{
				_groupsSource = value;
				RaisePropertiesChanged("GroupsSource");
			}
		}

		/// <summary>
		/// Backing value for FieldsSource. RefreshDisplay fills it from GetFields only when the
		/// selected layout has neither custom nor default column text, and Cleanup sets it to null.
		/// </summary>
		private IEnumerable<PivotGridField> _fieldsSource;

		// Focused pivot cell of the drill-down, kept per selected analysis item.
		private Dictionary<long, System.Drawing.Point> _drillDownSelections = new Dictionary<long, System.Drawing.Point>();

		// Let the user know what to do with the Analysis Display window.
		private string _overlayText = "Select desired analysis display.";
		public string OverlayText
		{
			get { return _overlayText; }
			set
			{
				_overlayText = value;
				RaisePropertiesChanged("OverlayText");
			}
		}

		private bool _overlayTextVisible = true;
		/// <summary>
		/// RefreshDisplay hides the overlay once an analysis is selected and shows it again when
		/// none is. ResetNavTreeSelection also shows it when the selection is empty.
		/// </summary>
		public bool OverlayTextVisible
		{
			get { return _overlayTextVisible; }
			set
			{
				_overlayTextVisible = value;
				RaisePropertiesChanged("OverlayTextVisible");
			}
		}

		/// <summary>
		/// Edit buffer that LayoutNameEditView binds to through its DataContext.
		/// ExecuteEditLayoutCommand loads the caption into it before the dialog opens and copies it
		/// back to the tree item only when the dialog returns true.
		/// </summary>
		private string _layoutNameText;
		public string LayoutNameText
		{
			get { return _layoutNameText; }
			set
			{
				_layoutNameText = value;
				RaisePropertiesChanged("LayoutNameText");
			}
		}

		private string _layoutHelpText;
		public string LayoutHelpText
		{
			get { return _layoutHelpText; }
			set
			{
				_layoutHelpText = value;
				RaisePropertiesChanged("LayoutHelpText");
			}
		}

		/// <summary>
		/// InvalidateCommands re-evaluates the parameterless commands here. The Object-parameter
		/// layout commands below receive a NavTreeModel from the layouts tree, and their Can
		/// methods reject null and any other type.
		/// </summary>
		public DelegateCommand ExportAnalysisCommand { get; set; }
		public DelegateCommand ResetDefaultLayoutCommand { get; set; }
		public DelegateCommand ShowFieldsListCommand { get; set; }
		public DelegateCommand EditInfoRecCommand { get; set; }
		public DelegateCommand EditSubjectCommand { get; set; }
		public DelegateCommand<Object> EditLayoutCommand { get; set; }
		public DelegateCommand<Object> MoveLayoutUpCommand { get; set; }
		public DelegateCommand<Object> MoveLayoutDownCommand { get; set; }
		public DelegateCommand<Object> SetLayoutAsDefaultCommand { get; set; }
		public DelegateCommand<Object> AddCopyLayoutCommand { get; set; }
		public DelegateCommand<Object> RemoveLayoutCommand { get; set; }

		/// <summary>
		/// Declared with new, so it hides the base member of the same name. GetValue and SetValue
		/// keep the command in the view model's property store, keyed by the property name.
		/// </summary>
		public new ICommand<CellInfo> ShowDrillDownCommand
		{
			get { return GetValue<ICommand<CellInfo>>(); }
			set { SetValue(value); }
		}

		public bool HighlightZeroValues
		{
			get
			{
				return _highlightZeroValues;
			}
			set
			{
				_highlightZeroValues = value;
				RaisePropertiesChanged("HighlightZeroValues");
			}
		}

		/// <summary>
		/// The DrillDownHgt setter sets this when it accepts a new height. Cleanup calls
		/// SaveHgtSettings only while it is true, and SaveHgtSettings clears it.
		/// </summary>
		public bool DirtyHgtSettings { get; set; }

		// Code specific to the specific analyses:
		// Switches for data bind possibilities.
		public ETemplateGroupClass CurrentDataSourceType
		{
			// Reads _currentDataSourceType, which RefreshPivotData also writes directly after
			// GetData without raising a notification. BuildDrillDownItemsSet and
			// GetDefaultCompositeColumnSettings both branch on this value.
			get { return _currentDataSourceType; }
			set
			{
				_currentDataSourceType = value;
				RaisePropertyChanged("CurrentDataSourceType");
			}
		}

		public EAnalysisFieldType CurrentDrillDownFieldType
		{
			// Picks which count BuildDrillDownItemsSet copies into CHILDCOUNT, and which service
			// lookup GetChildRecords makes for repos rows. DbPathChange resets it to Qty.
			get { return _currentDrillDownFieldType; }
			set
			{
				_currentDrillDownFieldType = value;
				RaisePropertiesChanged("CurrentDrillDownFieldType");
			}
		}

		/// <summary>
		/// Backing value for ShowRowColHighlight. It goes true when a drill-down selection is saved
		/// or restored for the current analysis, and false when that selection is cleared or found
		/// stale.
		/// </summary>
		private bool _ShowRowColHighlight;
		public bool ShowRowColHighlight
		{
			get
			{
				return _ShowRowColHighlight;
			}

			set
			{
				_ShowRowColHighlight = value;
				RaisePropertiesChanged("ShowRowColHighlight");
			}
		}

		// Drill Down Grid parameters.
		private GridLength _DrillDownHgt;
		/// <summary>
		/// ExecuteShowDrillDown and DbPathChange write this field directly, so the property
		/// setter's clearing and notifying do not run on those paths. ResetDrillDownSelection and
		/// ClearDrillDownSelection check it first and do nothing while it is false.
		/// </summary>
		private bool _drillDownActive;

		public bool DrillDownActive
		{
			get
			{
				return _drillDownActive;
			}
			set
			{
				// Closing the drill-down forgets the saved focused cell of every analysis, not
				// just the current one, and blanks the drill-down rows.
				if (value == false)
				{
					_drillDownSelections.Clear();
					DrillDownItemsSet = null;
					ShowRowColHighlight = false;								
				}
				else if(_drillDownActive == false)
				{
					// Opening from the closed state records which analysis is being drilled into.
					// If a source list is present it is dropped: assigning null gives a new empty
					// DrillDownItemsSet, and BuildDrillDownItemsSet(null) returns another empty
					// one, so the drill-down opens empty until a cell is chosen.
					_lastSelectedTreeItemDrilledDown = SelectedTreeItem.ItemID;
					if(SourceCellList != null)
					{
						SourceCellList = null;
						DrillDownItemsSet = BuildDrillDownItemsSet(SourceCellList);
					}
				}

				// Both properties are raised because the DrillDownHgt getter depends on this flag.
				_drillDownActive = value;
				RaisePropertiesChanged("DrillDownActive");
				RaisePropertiesChanged("DrillDownHgt");
			}
		}

		public GridLength DrillDownHgt
		{
			get
			{
				// While the drill-down is closed the getter reports a zero height, so the
				// drill-down row collapses while _DrillDownHgt keeps the last real height.
				if (DrillDownActive)
					return _DrillDownHgt;
				else
					return new GridLength(0);
			}
			set
			{
				// Any height set while the drill-down is closed is dropped, so the zero the getter
				// reports cannot overwrite the saved height. An accepted height marks the settings
				// dirty so that Cleanup persists it.
				if (DrillDownActive)
				{
					_DrillDownHgt = value;
					DirtyHgtSettings = true;
					RaisePropertyChanged("DrillDownHgt");
				}
			}
		}


		private bool _preFilterData = false;
		public bool PreFilterData
		{
			get
			{
				return _preFilterData;
			}
			set
			{
				_preFilterData = value;
				RaisePropertiesChanged("PreFilterData");
			}
		}


		private double _SearchBorderThickness;
		private double _FilterBorderThickness;

		private bool _showMainHorzLines;
		private bool _showMainVertLines;
		private bool _altMainLines;
		private bool _showCompVwHorzLines;
		private bool _showCompVwVertLines;
		private bool _altCompVwLines;

		private bool _exportInProgress = false;
		private bool _sessionDeleteItemConfirmation = false;
		private bool _actionInProgress = false;

		/// <summary>
		/// RestorePivotGridSettings sets this before it restores a layout, and RefreshPivotData
		/// clears it at its end. While it is true, ResetDrillDownSelection ignores focused-cell
		/// changes, so cells the control moves through during a restore are not saved as
		/// selections.
		/// </summary>
		private bool _pivotResetInProgress = false;
		/// <summary>
		/// ItemID of the analysis whose drill-down rows are currently loaded, with 0L meaning none.
		/// RestoreDrillDown rebuilds the rows only when the selected analysis differs from this ID.
		/// </summary>
		private long _lastSelectedTreeItemDrilledDown = 0L;

		private ObservableCollection<BaseListItemModel> _drillDownItemsSet;

		public IEnumerable<PivotGridField> FieldsSource
		{
			get { return _fieldsSource; }
			set
			{
				_fieldsSource = value;
				RaisePropertiesChanged("FieldsSource");
			}
		}

		/// <summary>
		/// Pivot rows behind the focused cell. Every assignment, null included, replaces
		/// DrillDownItemsSet with a new empty collection, so callers that need rows must build them
		/// after assigning, as RestoreDrillDown does.
		/// </summary>
		List<AnalysisPivotItemModel> _cellList;
		public List<AnalysisPivotItemModel> SourceCellList
		{
			get { return _cellList; }
			set
			{
				_cellList = value;
				RaisePropertiesChanged("SourceCellList");
				DrillDownItemsSet = new ObservableCollection<BaseListItemModel>();
			}
		}

		/// <summary>
		/// Filled by SetContextMenuItems with the drill-down view's menu entries and their keyboard
		/// gestures.
		/// </summary>
		protected List<ContextMenuItem> _DrillDownContextMenuItems;
		public List<ContextMenuItem> DrillDownContextMenuItems
		{
			get
			{
				return _DrillDownContextMenuItems;
			}
			set
			{
				_DrillDownContextMenuItems = value;
				RaisePropertyChanged("DrillDownContextMenuItems");
			}
		}

		protected bool _IsDrillDownItemSelected;

		protected ObservableCollection<object> _selectedDrillDownItems;

		protected AnalysisPivotItemModel _currentDrillDownItem;
		protected AnalysisPivotItemModel _selectedDrillDownItem;

		/// <summary>
		/// Rows shown in the drill-down tree, built by BuildDrillDownItemsSet. Code that blanks the
		/// drill-down sets this to null or to an empty collection.
		/// </summary>
		public ObservableCollection<BaseListItemModel> DrillDownItemsSet
		{
			get { return _drillDownItemsSet; }
			set { _drillDownItemsSet = value; RaisePropertyChanged("DrillDownItemsSet"); }
		}

		/// <summary>
		/// The result is only the number of row indexes passed in: for [0, 4, 9] it returns 3. Each
		/// index is also looked up in GridItemsSet and its EventsCount written to the console,
		/// which has no effect on the result.
		/// </summary>
		public long CustomEventsTotal(List<int> sourceList)
		{
			foreach (int childItem in sourceList)
				Console.Write(GridItemsSet[childItem].EventsCount);

			return sourceList.Count;
		}

		/// <summary>
		/// Returns the number of indexes in the list; an empty list gives 0.
		/// </summary>
		public long CustomFamiliesTotal(List<int> sourceList)
		{
			return sourceList.Count;
		}

		/// <summary>
		/// Returns the number of indexes in the list, the same as CustomFamiliesTotal.
		/// </summary>
		public long CustomSubjectsTotal(List<int> sourceList)
		{
			return sourceList.Count;
		}
		public AnalysisViewModel(IDataService dataService, IFenvalixDialogService dialogService,
				IConfigService configService, IMediaService mediaService, IReportService reportService, IAnalysisService analysisService)
				: base(dataService, dialogService, configService, mediaService, reportService)
		{
			// Screen type, list type and navigation class are set before the commands are built.
			// The drill-down height is then read from user settings, and the format and group
			// sources start as empty lists. The constructor ends with RefreshPivotData, which only
			// clears GridItemsSet when no analysis is selected.
			_ThisViewDataType = EClzScreenTypes.Analysis;
			_CurrentListType = EListControlTypes.PivotGrid;
			NavClass = ENavigation_Class.ncAnalysis;

			NavTreeTitle = "Analyses";

			_AnalysisService = analysisService;

			ExportAnalysisCommand = new DelegateCommand(ExecuteExportAnalysis, CanExportAnalysis);
			ResetDefaultLayoutCommand = new DelegateCommand(ExecuteResetDefaultLayout, CanResetDefaultLayout);
			ShowDrillDownCommand = new DelegateCommand<CellInfo>(ExecuteShowDrillDown, CanShowDrillDown);
			ShowFieldsListCommand = new DelegateCommand(ExecuteShowFieldsList, CanShowFieldsList);
			EditInfoRecCommand = new DelegateCommand(ExecuteEditInfoRec, CanExecuteEditInfoRec);
			EditSubjectCommand = new DelegateCommand(ExecuteEditSubject, CanExecuteEditSubject);
			EditLayoutCommand = new DelegateCommand<Object>(ExecuteEditLayoutCommand, CanExecuteEditLayoutCommand);
			MoveLayoutUpCommand = new DelegateCommand<Object>(ExecuteMoveLayoutUpCommand, CanExecuteMoveLayoutUpCommand);
			MoveLayoutDownCommand = new DelegateCommand<Object>(ExecuteMoveLayoutDownCommand, CanExecuteMoveLayoutDownCommand);
			SetLayoutAsDefaultCommand = new DelegateCommand<Object>(ExecuteSetLayoutAsDefaultCommand, CanExecuteSetLayoutAsDefaultCommand);
			AddCopyLayoutCommand = new DelegateCommand<Object>(ExecuteAddCopyLayoutCommand, CanExecuteAddCopyLayoutCommand);
			RemoveLayoutCommand = new DelegateCommand<Object>(ExecuteRemoveLayoutCommand, CanExecuteRemoveLayoutCommand);

			// ConvertSettingsStrToGL turns the stored settings string back into a GridLength.
			// SaveHgtSettings writes it with the matching ConvertGLToSettingsStr.
			_DrillDownHgt = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.DrillDownHgt, null);

			FormatConditionsSource = new List<FormatConditionItem>();
			GroupsSource = new List<string>();


			RefreshPivotData();
		}

		/// <summary>
		/// Adds CanExecuteChanged notifications for the five parameterless commands of this screen
		/// on top of the base commands. ShowDrillDownCommand and the layout commands are not
		/// refreshed here.
		/// </summary>
		public override void InvalidateCommands()
		{
			base.InvalidateCommands();
			ExportAnalysisCommand.RaiseCanExecuteChanged();
			ResetDefaultLayoutCommand.RaiseCanExecuteChanged();
			ShowFieldsListCommand.RaiseCanExecuteChanged();
			EditInfoRecCommand.RaiseCanExecuteChanged();
			EditSubjectCommand.RaiseCanExecuteChanged();
		}

		/// <summary>
		/// Order matters here: index 0 must be the pivot view and index 1 the drill-down view,
		/// because the rest of this class reaches the views by those indexes. SetContextMenuItems
		/// runs last because it attaches a menu to the drill-down view at index 1.
		/// </summary>
		protected override void SetupSupportedViews()
		{
			SupportedViews.Add(new ViewVM() { View = new PivotGridView(), ViewDisplay = "AnalysisPivotView", ViewType = typeof(PivotGridView), ViewModelType = typeof(AnalysisViewModel) });
			SupportedViews.Add(new ViewVM() { View = new DrillDownView(EAnalysisFieldType.Qty), ViewDisplay = "DrillDownView", ViewType = typeof(DrillDownView), ViewModelType = typeof(AnalysisViewModel) });
			SetContextMenuItems();
		}

		/// <summary>
		/// Registers events, navigates to the pivot view and clears any wait cursor. The list type
		/// is always set to PivotGrid, whatever useListType is, and the search parameters are
		/// marked as changed.
		/// </summary>
		public override void SetInitialPanel(EListControlTypes useListType)
		{
			RegisterEvents();

			SupportedViews[0].NavigateExecute();
			_CurrentListType = EListControlTypes.PivotGrid;

			Mouse.OverrideCursor = null;
			_SearchParamsChanged = true;
		}

		/// <summary>
		/// Reacts to broadcast refresh actions only while an analysis is selected. Source analyses
		/// also react to repository and source list refreshes; subject, event and family analyses
		/// react only to the grid, document and subject refreshes. On a match the data is marked
		/// dirty and SourceCellList is cleared, so the next RefreshPivotData reloads the rows, and
		/// RefreshDisplay(false) skips the expand and collapse step.
		/// </summary>
		protected override void MsgMonitor(string action)
		{
			base.MsgMonitor(action);

			if (_SelectedTreeItem == null)
				return;
			switch (_SelectedTreeItem.GroupClass)
			{
				case ETemplateGroupClass.SourceAnlys:
					if (action == "REFRESH THE ANALYSIS GRID"
						 || action == "REFRESH THE DOCUMENTS LIST"
						|| action == "REFRESH THE REPOSITORIES LIST"
						|| action == "REFRESH THE SUBJECTS LIST"
						|| action == "REFRESH THE SOURCES LIST")
					{
						_HasDirtyData = true;
						SourceCellList = null;
						RefreshDisplay(false);
					}
					break;

				case ETemplateGroupClass.SubjAnlys:
				case ETemplateGroupClass.EventAnlys:
				case ETemplateGroupClass.FamilyAnlys:
					if (action == "REFRESH THE ANALYSIS GRID"
							|| action == "REFRESH THE DOCUMENTS LIST"
								|| action == "REFRESH THE SUBJECTS LIST")
					{
						_HasDirtyData = true;
						SourceCellList = null;
						RefreshDisplay(false);
					}
					break;
			}
		}

		////////////////  LAYOUTS TREE MANAGEMENT CODE

		private bool CanExecuteAddCopyLayoutCommand(object arg)
		{
			// Any NavTreeModel can be copied, built-in layouts included. The copy is what becomes
			// user defined.
			if (arg == null)
				return false;

			if ((arg as NavTreeModel) == null)
				return false;

			return true;
		}
		private void ExecuteAddCopyLayoutCommand(object obj)
		{
			// Every layout command except remove calls ExtractGridColumnDetails first. Its
			// argument is true when an external file ID is current.
			bool extractOk = ExtractGridColumnDetails(_DataService.GetCurrentExtFileID() != null);
			NavTreeModel selectedTreeItem = obj as NavTreeModel;

			// The clone is marked user defined, so the remove command will accept it, and placed
			// at level 3. Its SortOrder is the current branch size, which appends it: a branch
			// holding 4 layouts gives the copy SortOrder 4.
			NavTreeModel newItem = selectedTreeItem.CloneFavorite();
			newItem.UserDefined = true;
			newItem.Level = 3;

			// The branch is found at index (int)GroupClass - 4 in _ViewNavigation; a group class
			// value of 6 selects _ViewNavigation[2]. The layout commands all use this mapping, so
			// the branch order built by GetNavData has to line up with the enum values.
			NavTreeModel analysesBranch = _ViewNavigation[(int)(newItem.GroupClass) - 4];
			int branchCount = analysesBranch.SubGroups.Count;
			newItem.SortOrder = branchCount;

			// The copy is saved to storage before it is added to the visible branch.
			_DataService.GetDataAccess().SaveUserLayout(newItem);
			analysesBranch.SubGroups.Add(newItem);
		}

		private bool CanExecuteSetLayoutAsDefaultCommand(object arg)
		{
			if (arg == null)
				return false;

			NavTreeModel targetItem = arg as NavTreeModel;
			if (targetItem == null)
				return false;

			// Only the analysis currently selected in the tree qualifies, which is the layout
			// shown in the pivot.
			if (targetItem != _SelectedTreeItem)
				return false;

			return true;
		}
		private void ExecuteSetLayoutAsDefaultCommand(object obj)
		{
			NavTreeModel selectedTreeItem = obj as NavTreeModel;

			bool extractOk = ExtractGridColumnDetails(_DataService.GetCurrentExtFileID() != null);
			// RefreshDisplay falls back to DefaultGridColumns when the custom text is empty.
			// Copying the current custom layout here therefore makes it the layout that
			// ResetDefaultLayout and a cleared layout return to.
			selectedTreeItem.DefaultGridColumns = selectedTreeItem.CustomGridColumns;
			_DataService.GetDataAccess().SaveUserLayout(selectedTreeItem);
		}

		private bool CanExecuteMoveLayoutDownCommand(object arg)
		{
			if (arg == null)
				return false;

			NavTreeModel targetItem = arg as NavTreeModel;

			NavTreeModel analysesBranch = _ViewNavigation[(int)(targetItem.GroupClass) - 4];
			int branchCount = analysesBranch.SubGroups.Count;

			if (targetItem == null)
				return false;

			// The move is refused at the last position. With 5 layouts, SortOrder 4 gives 4 >= 4
			// and returns false, while SortOrder 3 is allowed.
			if (targetItem.SortOrder >= (branchCount - 1))
				return false;

			return true;
		}
		private void ExecuteMoveLayoutDownCommand(object obj)
		{
			NavTreeModel selectedTreeItem = obj as NavTreeModel;

			bool extractOk = ExtractGridColumnDetails(_DataService.GetCurrentExtFileID() != null);
			NavTreeModel analysesBranch = _ViewNavigation[(int)(selectedTreeItem.GroupClass) - 4];

			// The selected layout swaps SortOrder with its neighbour below, and both are saved.
			// SubGroups.Move then uses SortOrder as the collection index, which holds while each
			// SortOrder equals its position. For [A,B,C] moving B down: B gets 2, C gets 1, and
			// Move(1,2) gives [A,C,B].
			int srcIndex = selectedTreeItem.SortOrder;
			int dstIndex = selectedTreeItem.SortOrder + 1;

			foreach (NavTreeModel item in analysesBranch.SubGroups)
			{
				if (item.ItemID == selectedTreeItem.ItemID)
				{
					item.SortOrder = dstIndex;
					_DataService.GetDataAccess().SaveUserLayout(item);
				}
				else
				   if (item.SortOrder == dstIndex)
				{
					item.SortOrder = srcIndex;
					_DataService.GetDataAccess().SaveUserLayout(item);
				}
			}

			analysesBranch.SubGroups.Move(srcIndex, dstIndex);
		}

		private bool CanExecuteMoveLayoutUpCommand(object arg)
		{
			if (arg == null)
				return false;

			NavTreeModel targetItem = arg as NavTreeModel;

			if (targetItem == null)
				return false;

			// Refused at the first position, SortOrder 0.
			if (targetItem.SortOrder <= 0)
				return false;

			return true;
		}
		private void ExecuteMoveLayoutUpCommand(object obj)
		{
			NavTreeModel selectedTreeItem = obj as NavTreeModel;

			bool extractOk = ExtractGridColumnDetails(_DataService.GetCurrentExtFileID() != null);
			NavTreeModel analysesBranch = _ViewNavigation[(int)(selectedTreeItem.GroupClass) - 4];

			// Mirror of the move down. For [A,B,C] moving C up: B, found at dstIndex 1, gets 2, C
			// gets 1, both are saved, and Move(2,1) gives [A,C,B]. The selected item never matches
			// the first test because its SortOrder is srcIndex.
			int srcIndex = selectedTreeItem.SortOrder;
			int dstIndex = selectedTreeItem.SortOrder - 1;

			foreach (NavTreeModel item in analysesBranch.SubGroups)
			{
				if (item.SortOrder == dstIndex)
				{
					item.SortOrder = srcIndex;
					_DataService.GetDataAccess().SaveUserLayout(item);
				}
				else
				   if (item.ItemID == selectedTreeItem.ItemID)
				{
					item.SortOrder = dstIndex;
					_DataService.GetDataAccess().SaveUserLayout(item);
				}
			}

			analysesBranch.SubGroups.Move(srcIndex, dstIndex);
		}

		private bool CanExecuteEditLayoutCommand(object arg)
		{
			if (arg == null)
				return false;

			NavTreeModel item = arg as NavTreeModel;

			if (item == null)
				return false;

			// Items without a positive ParentItemID, which are the branch headers, cannot be
			// renamed.
			if (item.ParentItemID <= 0)
				return false;

			return true;
		}
		private void ExecuteEditLayoutCommand(object obj)
		{
			bool extractOk = ExtractGridColumnDetails(_DataService.GetCurrentExtFileID() != null);
			NavTreeModel selectedTreeItem = obj as NavTreeModel;

			// The dialog binds to this view model. The caption and hint are copied into the
			// buffers beforehand and written back and saved only when ShowDialog returns true. A
			// cancel leaves the tree item unchanged, although the buffer text stays as edited.
			// Close is called after the dialog has returned.
			LayoutNameEditView editRecView = new LayoutNameEditView();

			LayoutNameText = selectedTreeItem.Caption;
			LayoutHelpText = selectedTreeItem.HintText;
			editRecView.DataContext = this;
			editRecView.Owner = Application.Current.MainWindow;
			if (editRecView.ShowDialog() == true)
			{
				selectedTreeItem.Caption = LayoutNameText;
				selectedTreeItem.HintText = LayoutHelpText;
				_DataService.GetDataAccess().SaveUserLayout(selectedTreeItem);
			}
			editRecView.Close();
		}

		private bool CanExecuteRemoveLayoutCommand(object arg)
		{
			if (arg == null)
				return false;

			NavTreeModel item = arg as NavTreeModel;

			if (item == null)
				return false;

			// Only user-defined layouts can be removed, so built-in ones remain.
			if (!item.UserDefined)
				return false;

			return true;
		}
		private void ExecuteRemoveLayoutCommand(object obj)
		{
			NavTreeModel selectedTreeItem = obj as NavTreeModel;

			// The layout is deleted from storage first, then removed from its branch. The
			// remaining layouts are renumbered from 0 and each one is saved, closing the gap:
			// removing B from [A,B,C] leaves A=0 and C=1.
			_DataService.GetDataAccess().DeleteUserLayout(selectedTreeItem);

			NavTreeModel analysisBranch = _ViewNavigation[(int)(selectedTreeItem.GroupClass) - 4];

			int newSort = 0;
			analysisBranch.SubGroups.Remove(selectedTreeItem);

			foreach (NavTreeModel sortItem in analysisBranch.SubGroups)
			{
				sortItem.SortOrder = newSort;
				newSort++;
				_DataService.GetDataAccess().SaveUserLayout(sortItem);
			}
			// When the removed layout was the one shown, the selection is cleared through the
			// property so that the selection-change logic runs.
			if (selectedTreeItem == _SelectedTreeItem)
				SelectedTreeItem = null;
		}

		////////////////  LAYOUTS TREE MANAGEMENT CODE

		public override bool CanDoToggleCompositeCommand()
		{
			// The composite view toggle is never offered on the analysis screen.
			return false;
		}


		/// <summary>
		/// Reloads rows only when the selected analysis's group class differs from the one loaded,
		/// or when the data is dirty. Otherwise the pivot control recomputes from the rows it
		/// already holds. It then restores the saved drill-down for this analysis or blanks it.
		/// Clearing _pivotResetInProgress at the end lets ResetDrillDownSelection record focus
		/// changes again.
		/// </summary>
		public void RefreshPivotData()
		{
			LogUtil.Log("AnalysisViewModel: Refresh Pivot Data", ELogPriority.Information);
			if (_SelectedTreeItem != null)
			{
				if (_currentDataSourceType != _SelectedTreeItem.GroupClass || _HasDirtyData == true)
				{
					// Clear the grid Item Source.
					GridItemsSet = null;
					// GetData will reset the grid Item Source.
					GetData();
					// The old drill-down rows are dropped after a reload. The loaded class is
					// recorded so that the next call for the same class takes the RefreshData path
					// instead of reloading.
					DrillDownItemsSet = null;
					_currentDataSourceType = _SelectedTreeItem.GroupClass;
				}
				else
				{
					(SupportedViews[0].View as PivotGridView).PivotControl.RefreshData();
				}
				// The drill-down is restored only when a focused cell was saved for this analysis;
				// otherwise the highlight goes off and the rows are blanked.
				if(_drillDownSelections.ContainsKey(SelectedTreeItem.ItemID))
				{
					ShowRowColHighlight = true;
					RestoreDrillDown();
				}
				else
				{
					ShowRowColHighlight = false;
					DrillDownItemsSet = null;
				}
			}
			else
			{
				GridItemsSet = null;
			}
			_pivotResetInProgress = false;
			InvalidateCommands();
		}

		/// <summary>
		/// Hides the main window busy indicator. Callers queue it with Dispatcher.InvokeAsync at
		/// Background priority, so it runs after the dispatcher's pending higher-priority work.
		/// </summary>
		public void ClearBusyIndicator()
		{
			Messenger.Default.Send(new BusyIndicatorStatusMessage() { ForMainWindow = true, Header = "", IsBusy = false });
		}

		protected override void DbPathChange(DbPathChangeMessage msg)
		{
			// A new database path drops all per-database state. Setting _FullNavTree to null makes
			// GetNavData reload the tree. The drill-down fields are written directly rather than
			// through their properties, so the setters' clearing and notifications do not run
			// here. The base handling runs last, after this state is reset.
			CurrentDataSourceType = ETemplateGroupClass.Undetermined;
			CurrentDrillDownFieldType = EAnalysisFieldType.Qty;

			DrillDownItemsSet = new ObservableCollection<BaseListItemModel>();
			_drillDownSelections.Clear();
			_drillDownActive = false;
			_SelectedTreeItem = null;
			_lastSelectedTreeItemDrilledDown = 0L;
			_FullNavTree = null;

			_currentDataSourceType = ETemplateGroupClass.Undetermined;

			base.DbPathChange(msg);
		}

		/// <summary>
		/// Rebuilds the pivot for the selected analysis. It clears the fields, then takes the
		/// layout text from the custom layout, else the default, else fields generated by
		/// GetFields. It restores that layout, sizes the columns, loads the drill-down column
		/// settings once, and refocuses the saved cell. Exceptions are logged and shown and
		/// InvalidateCommands still runs, but the early returns inside the try skip it.
		/// </summary>
		protected override void RefreshDisplay(bool resetToTop = true)
		{
			try
			{
				LogUtil.Log(string.Format("NavViewModel {0},  RefreshDisplay   TreeItemSelected: {1}", _ThisViewDataType.ToString(), _IsTreeItemSelected.ToString()), ELogPriority.Information);
				if (_IsTreeItemSelected)
				{
					// Safeguard here.  Should never no selected subfile index.
					if (_SelectedTreeItem == null)
					{
						LogUtil.Log("No Selected Tree Item.   RefreshDisplay ", ELogPriority.Information);
						return;
					}
					OverlayTextVisible = false;

					// The wait cursor and busy message go up before the slow work, and DoEvents
					// lets the UI show them first.
					Mouse.OverrideCursor = Cursors.Wait;
					Messenger.Default.Send(new BusyIndicatorStatusMessage() { ForMainWindow = true, Header = "Gathering records from the database...", IsBusy = true });
					DBUtils.DoEvents();

					// Clear the existing contents of the table.
					PivotGridView dataView = null;
					// The existing fields are removed inside BeginUpdate and EndUpdate, so the
					// control updates once for the whole change.
					if (SupportedViews.Count > 0)
					{
						dataView = (PivotGridView)SupportedViews[0].View;
						if (dataView != null)
						{
							dataView.PivotControl.HideFieldList();
							dataView.PivotControl.BeginUpdate();
							dataView.PivotControl.Fields.Clear();
							dataView.PivotControl.EndUpdate();
						}
					}

					if (_SelectedTreeItem.CustomGridColumns == null || _SelectedTreeItem.CustomGridColumns == "")
					{
						if (_SelectedTreeItem.DefaultGridColumns == null || _SelectedTreeItem.DefaultGridColumns == "")
						{
							LogUtil.Log(string.Format("Initializing CustomGridColumns via code for analysis selection: {0}.", _SelectedTreeItem.Caption), ELogPriority.Information);
							// With no saved layout at all, the fields are built in code for this
							// group class and loaded into the control, then
							// ExtractGridColumnDetails runs. If CustomGridColumns is still empty
							// after that, the method clears the cursor and busy indicator and
							// returns early, skipping the rest of the refresh, the focused-cell
							// restore and InvalidateCommands.
							FieldsSource = GetFields(_SelectedTreeItem.GroupClass);

							if (SupportedViews.Count > 0 && dataView != null)
							{
								dataView.PivotControl.HideFieldList();
								dataView.PivotControl.BeginUpdate();

								dataView.PivotControl.Fields.Clear();
								foreach (PivotGridField field in FieldsSource)
								{
									// ImmediateUpdateExcelStyleFilter is switched off on every
									// field here, again in GetFields, and again after a layout
									// restore below.
									field.ImmediateUpdateExcelStyleFilter = false;
									dataView.PivotControl.Fields.Add(field);
								}

								dataView.PivotControl.EndUpdate();
							}

							bool extractOk = ExtractGridColumnDetails(_DataService.GetCurrentExtFileID() != null);

							if (string.IsNullOrEmpty(_SelectedTreeItem.CustomGridColumns))
							{
								Mouse.OverrideCursor = null;
								Application.Current.Dispatcher.InvokeAsync(() => ClearBusyIndicator(), DispatcherPriority.Background);

								//pausing for pop-up
								return;
							}
						}
						else
						{
							// Only a default layout exists. UpdateGridColumnSettings returns that
							// default because the custom text is empty, and it becomes the item's
							// custom layout.
							_SelectedTreeItem.CustomGridColumns = UpdateGridColumnSettings();
						}
					}

					if (_SelectedTreeItem.CustomGridColumns != null && _SelectedTreeItem.CustomGridColumns != "")
					{
						//Extract and set custom columns, sorting and grouping on DataGridControl
						RestorePivotGridSettings();

						foreach (PivotGridField field in dataView.PivotControl.Fields)
						{
							field.ImmediateUpdateExcelStyleFilter = false;
						}

						// Rows and columns are expanded or collapsed from the user options only
						// when resetToTop is true. MsgMonitor and the column chooser pass false,
						// which keeps the current state.
						if (resetToTop)
						{
							if (_ConfigService.GetOptions().ExpandAnalysisRows)
								dataView.PivotControl.ExpandAllRows();
							else
								dataView.PivotControl.CollapseAllRows();

							if (_ConfigService.GetOptions().ExpandAnalysisColumns)
								dataView.PivotControl.ExpandAllColumns();
							else
								dataView.PivotControl.CollapseAllColumns();
						}
					}
					else
					{
						LogUtil.Log(string.Format("There are no column settings available for this analysis selection: {0}.", _SelectedTreeItem.Caption), ELogPriority.Information);
						_DialogService.ShowErrorMessage("There are no column settings available for this analysis selection.", "Display Error", null);
					}

					if (dataView != null)
					{
						// Column widths are fitted after the layout is in place, and this also
						// runs when no layout could be applied.
						dataView.SetBestFit();
					}

					// Drill-down column settings are built only when none are held, and once
					// loaded they are kept across refreshes. The composite column text is
					// regenerated with UpdateCompositeColumns when it is missing or not marked as
					// updated. It is then deserialized into columns and sort settings, and a null
					// sort list becomes an empty one.
					if (_TreeColSettings == null || _TreeColSettings.Count == 0)
					{
						//Extract composite columns as column headings for references section and populate dictionary dictColumExtraction
						_TreeColSettings = new ObservableCollection<MainGridColumnSettings>();

						if (_SelectedTreeItem.CustomCompositeColumns == null || _SelectedTreeItem.CustomCompositeColumns == "" || _SelectedTreeItem.UpdatedCompColumns == false)
						{
							_SelectedTreeItem.CustomCompositeColumns = UpdateCompositeColumns(_SelectedTreeItem);
						}

						MainGridSettings mySettings = Serializer.Deserialize<MainGridSettings>(_SelectedTreeItem.CustomCompositeColumns) as MainGridSettings;
						_TreeColSettings = new ObservableCollection<MainGridColumnSettings>(mySettings.Columns);
						_TreeSortSettings = mySettings.SortDescriptions;
						if (_TreeSortSettings == null)
							_TreeSortSettings = new List<GridSortSettings>();
					}
					RaisePropertyChanged("TreeColumnSettings");
					RaisePropertyChanged("TreeSortSettings");
					// Pushes the column settings to the drill-down view. Clearing _HasDirtyData
					// stops ResetNavTreeSelection from running another refresh.
					SetupGridColumns();
					_HasDirtyData = false;
				}
				else
				{
					// With nothing selected, the overlay returns and the data is marked dirty, so
					// the next ResetNavTreeSelection refreshes the display.
					OverlayTextVisible = true;
					_HasDirtyData = true;
				}
				Mouse.OverrideCursor = null;

				Application.Current.Dispatcher.InvokeAsync(() => ClearBusyIndicator(), DispatcherPriority.Background);

				// When this analysis has a saved cell, it is refocused with the focus rectangle
				// drawn. The drill-down is refilled from that cell only when the drill-down is
				// open and its tree currently has no nodes.
				if(SelectedTreeItem != null && _drillDownSelections.ContainsKey(SelectedTreeItem.ItemID))
				{
					(SupportedViews[0].View as PivotGridView).PivotControl.FocusedCell = new System.Drawing.Point(_drillDownSelections[SelectedTreeItem.ItemID].X, _drillDownSelections[SelectedTreeItem.ItemID].Y);
					(SupportedViews[0].View as PivotGridView).PivotControl.Focus();
					(SupportedViews[0].View as PivotGridView).PivotControl.DrawFocusedCellRect = true;
					// The drill down can only be refreshed here if the analysis drill down is already open.
					if (DrillDownActive == true && (SupportedViews[1].View as DrillDownView).tRView.Nodes.Count == 0)
						(SupportedViews[0].View as PivotGridView).UpdateDrillDown((SupportedViews[0].View as PivotGridView).PivotControl.FocusedCell);
				}
			}
			catch (System.Exception ex)
			{
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("Error refreshing display.", "Contact Fenvalix Support", ex, true, null);
			}
			InvalidateCommands();
		}

		/// <summary>
		/// Refreshes fully when the data is dirty. Otherwise, if nothing is selected, it only shows
		/// the overlay and clears the busy indicator.
		/// </summary>
		public override void ResetNavTreeSelection()
		{
			LogUtil.Log(string.Format("NavViewModel {0},  ResetNavTreeSelection   TreeItemSelected: {1}", _ThisViewDataType.ToString(), _IsTreeItemSelected.ToString()), ELogPriority.Information);
			if (_HasDirtyData == true)
			{
				RefreshDisplay(true);
			}
			else if (SelectedTreeItem == null)
			{
				OverlayTextVisible = true;

				Application.Current.Dispatcher.InvokeAsync(() => ClearBusyIndicator(), DispatcherPriority.Background);
			}
			InvalidateCommands();
		}

		/// <summary>
		/// Applies the held column and sort settings to the drill-down view at index 1. The second
		/// argument is true when a primary external ID exists. Three column-setting properties are
		/// then raised so bindings re-read them.
		/// </summary>
		protected override void SetupGridColumns()
		{
			LogUtil.Log(string.Format("SetupGridColumns - {0} SupportedViews", this.SupportedViews.Count), ELogPriority.Information);

			if (SupportedViews.Count > 1)
			{
				var drillDownView = SupportedViews[1].View as DrillDownView;

				if (drillDownView != null)
				{
					drillDownView.SetupGridColumns(_TreeColSettings, (_DataService.GetPrimaryExternalID() != null), false);
					drillDownView.SetupGridSorting(_TreeSortSettings);
					drillDownView.MyScreenType = _ThisViewDataType;
				}
			}
			RaisePropertyChanged("GridColumnSettings");
			RaisePropertyChanged("TreeColumnSettings");
			RaisePropertyChanged("ColumnSettings");
		}


		/// <summary>
		/// Persists the drill-down height only when it changed, runs the base cleanup, then
		/// releases the grid, field, group and format sources.
		/// </summary>
		public override void Cleanup()
		{
			if (DirtyHgtSettings)
				SaveHgtSettings();

			base.Cleanup();

			// Clean up
			GridItemsSet = null;
			FieldsSource = null;
			GroupsSource = null;
			FormatConditionsSource = null;

		}

		/// <summary>
		/// The reset flag is set here and not cleared; RefreshPivotData clears it. A restore error
		/// is logged and shown and not rethrown, so RefreshDisplay carries on with whatever layout
		/// the control holds.
		/// </summary>
		private void RestorePivotGridSettings()
		{
			try
			{
				_pivotResetInProgress = true;
				if (SupportedViews.Count > 0)
				{
					PivotGridView dataView = (PivotGridView)(SupportedViews[0].View);
					if (dataView != null && _SelectedTreeItem != null)
					{
						dataView.RestorePivotLayout(_SelectedTreeItem.CustomGridColumns);
					}
				}
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occurred while restoring the pivot grid layout configuration.", "Contact Fenvalix support.", ex, true, null);
			}
		}

		/// <summary>
		/// Returns the custom layout text when it is set, else the default, and marks the item as
		/// having updated grid columns. If an exception is raised, it is logged and shown and an
		/// empty string is returned, which RefreshDisplay treats as having no column settings.
		/// </summary>
		protected override string UpdateGridColumnSettings()
		{
			string xmlPivotDataDefinition = string.Empty;

			try
			{
				//Get pivot definitions 
				string defaultPivotDefinition = _SelectedTreeItem.DefaultGridColumns;

				if (_SelectedTreeItem.CustomGridColumns == null || _SelectedTreeItem.CustomGridColumns == "")
				{
					xmlPivotDataDefinition = defaultPivotDefinition;
				}
				else
				{
					xmlPivotDataDefinition = _SelectedTreeItem.CustomGridColumns;
				}
				_SelectedTreeItem.UpdatedGridColumns = true;
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occurred while updating the grid column settings.", "Contact Fenvalix support.", ex, true, null);
			}

			return xmlPivotDataDefinition;
		}

		protected override bool CanExecuteEarlyCensusWksht()
		{
			// The early census worksheet command is always available on this screen.
			return true;
		}

		/// <summary>
		/// The full layout tree is loaded once and cached until DbPathChange sets it to null.
		/// _ViewNavigation is rebuilt on every call from the children of the first top-level group,
		/// keeping those that ShowItem accepts. The layout commands index these branches.
		/// </summary>
		public override void GetNavData(bool includeNoShows)
		{
			if (_FullNavTree == null)
			{
				_FullNavTree = _DataService.FillLayoutTreeModel();
			}

			if (_FullNavTree != null && _FullNavTree.SubGroups.Count > 0)
			{
				_ViewNavigation = new ObservableCollection<NavTreeModel>();

				foreach (NavTreeModel item in _FullNavTree.SubGroups[0].SubGroups)
					if (ShowItem(item))
						_ViewNavigation.Add(item);
			}
			else
			{
				LogUtil.Log("NavigatedViewModel: GetNavData - NavClass out of SubGroup range.", ELogPriority.Information);
			}
			RaisePropertyChanged("ViewNavigation");
		}

		/// <summary>
		/// Builds a new field list on every call, so each pivot control gets its own field objects.
		/// The 17 common fields come first: all are count-summarised, Country, State, County and
		/// Locality lie in the column area at indexes 0 to 3, and the rest start in the filter
		/// area, some hidden. Class-specific fields follow, and an unlisted class gets only the
		/// common fields.
		/// </summary>
		public static List<PivotGridField> GetFields(ETemplateGroupClass groupClass)
		{
			// Setting up Generic Grid View columns.
			List<PivotGridField> fields = new List<PivotGridField>()
			{
				new PivotGridField(){Name="fieldEventType", DataBinding = new DataSourceColumnBinding("EventType"), Area = FieldArea.FilterArea, Caption = "Info Rec Event Type", SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldLoc0", DataBinding = new DataSourceColumnBinding("Country"), Area = FieldArea.ColumnArea, AreaIndex = 0, Caption = "Country", SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldLoc1", DataBinding = new DataSourceColumnBinding("AdminDiv1"), Area = FieldArea.ColumnArea, AreaIndex = 1, Caption = "State", SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldLoc2", DataBinding = new DataSourceColumnBinding("AdminDiv2"), Area = FieldArea.ColumnArea, AreaIndex = 2, Caption = "County", SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldLoc3", DataBinding = new DataSourceColumnBinding("AdminDiv3"), Area = FieldArea.FilterArea, Visible = false, Caption = "Parish/Township", SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldLoc4", DataBinding = new DataSourceColumnBinding("AdminDiv4"), Area = FieldArea.FilterArea, Visible = false, Caption = "City/Town", SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldLoc5", DataBinding = new DataSourceColumnBinding("AdminDiv5"), Area = FieldArea.FilterArea, Visible = false, Caption = "Village/Neighborhood/Ward", SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldLocality", DataBinding = new DataSourceColumnBinding("Locality"), Area = FieldArea.ColumnArea, AreaIndex = 3, Caption = "Locality (City/Town/Parish/Township)", SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldInfoRecTitle", DataBinding = new DataSourceColumnBinding("TemplateTitle"), Area = FieldArea.FilterArea, Caption = "Info Rec Type", SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldYEAR", DataBinding = new DataSourceColumnBinding("YEAR"), Area = FieldArea.FilterArea, Caption = "Info Rec Year Text",  Visible = false, SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldYear10", DataBinding = new DataSourceColumnBinding("Year10"), Area = FieldArea.FilterArea, Caption = "Decade",  SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldYear50", DataBinding = new DataSourceColumnBinding("Year50"), Area = FieldArea.FilterArea, Caption = "50-year",  SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldYear100", DataBinding = new DataSourceColumnBinding("Year100"), Area = FieldArea.FilterArea, Caption = "Century",  SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldSortYear", DataBinding = new DataSourceColumnBinding("SortYear"), Area = FieldArea.FilterArea, Caption = "Info Rec Year",  SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldUSERRATING", DataBinding = new DataSourceColumnBinding("USERRATING"), Area = FieldArea.FilterArea, Caption = "Info Rec Rating", Width = 100,  SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldInfoRecID", DataBinding = new DataSourceColumnBinding("InfoRecID"),Area = FieldArea.FilterArea,  Visible = false, Caption = "Info Rec ID",Width = 140, SummaryType = FieldSummaryType.Count},
				new PivotGridField(){Name="fieldInfoRecLabel", DataBinding = new DataSourceColumnBinding("InfoRecLabel"), Area = FieldArea.FilterArea, Visible = true, Caption = "Information Record",SummaryType = FieldSummaryType.Count, Width = 140},
			};


			// Applies only to the 17 common fields. The per-class fields below set AllowedAreas
			// themselves.
			foreach (PivotGridField field in fields)
			{
				field.AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea;
				field.ImmediateUpdateExcelStyleFilter = false;
			}


			switch (groupClass)
			{
				case ETemplateGroupClass.SourceAnlys:
					fields.Add(new PivotGridField() { Name = "fieldSOURCEID", DataBinding = new DataSourceColumnBinding("SOURCEID"), Area = FieldArea.FilterArea, Caption = "Source ID", Visible = false, SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldItemType", DataBinding = new DataSourceColumnBinding("ItemType"), Area = FieldArea.RowArea, AreaIndex = 0, Caption = "Source Type", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldItemTitle", DataBinding = new DataSourceColumnBinding("ItemTitle"), AreaIndex = 1, Area = FieldArea.RowArea, Caption = "Source Label", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldItemInfoRating", DataBinding = new DataSourceColumnBinding("ItemInfoRating"), Area = FieldArea.FilterArea, Caption = "Source Info Rating", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldSOURCETITLE", DataBinding = new DataSourceColumnBinding("SOURCETITLE"), Area = FieldArea.FilterArea, Caption = "Source Title", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldARTICLETITLE", DataBinding = new DataSourceColumnBinding("ARTICLETITLE"), Area = FieldArea.FilterArea, Caption = "Article Title", Visible = false, SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldSourceAuthor", DataBinding = new DataSourceColumnBinding("SourceAuthor"), Area = FieldArea.FilterArea, Caption = "Author", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldRepositoryName", DataBinding = new DataSourceColumnBinding("RepositoryName"), Area = FieldArea.FilterArea, Caption = "Repository", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });

					// The count fields use a DistinctItemCount expression over ID columns rather
					// than a plain Count summary. Only the source analysis sets ShowGrandTotal on
					// its data fields.
					fields.Add(new PivotGridField() { Name = "fieldEventsCount", DataBinding = new ExpressionDataBinding("DistinctItemCount([EventIDs])"), Area = FieldArea.DataArea, Caption = "# Events", ShowGrandTotal = true, AllowedAreas = FieldAllowedAreas.DataArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldSubjectsCount", DataBinding = new ExpressionDataBinding("DistinctItemCount([SubjectIDs])"), Area = FieldArea.DataArea, Caption = "# Subjects", ShowGrandTotal = true, AllowedAreas = FieldAllowedAreas.DataArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldFamiliesCount", DataBinding = new ExpressionDataBinding("DistinctItemCount([FamilyIDs])"), Area = FieldArea.DataArea, Caption = "# Family Groups", ShowGrandTotal = true, AllowedAreas = FieldAllowedAreas.DataArea, Width = 100 });
					// RecordCount uses a Count summary, and each class captions it for what one
					// row represents.
					fields.Add(new PivotGridField() { Name = "fieldRecordCount", DataBinding = new DataSourceColumnBinding("RecordCount"), Area = FieldArea.DataArea, Visible = true, Caption = "# Info Records", Width = 100, AllowedAreas = FieldAllowedAreas.DataArea, SummaryType = FieldSummaryType.Count });
					break;

				case ETemplateGroupClass.SubjAnlys:
					// Only subject analyses have separate counts for primary and witness events,
					// taken from the PEventIDs and WEventIDs columns.
					fields.Add(new PivotGridField() { Name = "fieldSUBJECTDOCUMENTLINKID", DataBinding = new DataSourceColumnBinding("SUBJECTDOCUMENTLINKID"), Area = FieldArea.FilterArea, Visible = false, Caption = "Subjec-InfoRec Link ID", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldSUBJECTID", DataBinding = new DataSourceColumnBinding("SUBJECTID"), Area = FieldArea.FilterArea, Visible = false, Caption = "Subject ID", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldItemType", DataBinding = new DataSourceColumnBinding("ItemType"), Area = FieldArea.RowArea, AreaIndex = 0, Caption = "Subject Type", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldItemTitle", DataBinding = new DataSourceColumnBinding("ItemTitle"), Area = FieldArea.FilterArea, Caption = "Subject Name", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 150 }); 
					fields.Add(new PivotGridField() { Name = "fieldSubjectGivenName", DataBinding = new DataSourceColumnBinding("SubjectGivenName"), Area = FieldArea.FilterArea, Caption = "Given Name", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldSubjectSurname", DataBinding = new DataSourceColumnBinding("SubjectSurname"), Area = FieldArea.RowArea, AreaIndex = 1, Caption = "Surname", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldSubjectNameAndVitals", DataBinding = new DataSourceColumnBinding("SubjectNameAndVitals"), Area = FieldArea.FilterArea, Caption = "Subject Name (b., d.)", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldActualSurname", DataBinding = new DataSourceColumnBinding("ActualSurname"), Area = FieldArea.FilterArea, Caption = "Surname in Record", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldActualFullName", DataBinding = new DataSourceColumnBinding("ActualFullName"), Area = FieldArea.FilterArea, Caption = "Fullname in Record", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldActualGivenName", DataBinding = new DataSourceColumnBinding("ActualGivenName"), Area = FieldArea.FilterArea, Caption = "Given name in record", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldIsPrincipal", DataBinding = new DataSourceColumnBinding("IsPrincipal"), Area = FieldArea.FilterArea, Visible = false, Caption = "Primary Subject?", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });

					fields.Add(new PivotGridField() { Name = "fieldEventsCount", DataBinding = new ExpressionDataBinding("DistinctItemCount([EventIDs])"), Area = FieldArea.DataArea, Caption = "# Events", AllowedAreas = FieldAllowedAreas.DataArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldPrincipalEventsCount", DataBinding = new ExpressionDataBinding("DistinctItemCount([PEventIDs])"), Area = FieldArea.DataArea, Caption = "# Events(Primary)", AllowedAreas = FieldAllowedAreas.DataArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldWitnessEventsCount", DataBinding = new ExpressionDataBinding("DistinctItemCount([WEventIDs])"), Area = FieldArea.DataArea, Caption = "# Events(Witness)", AllowedAreas = FieldAllowedAreas.DataArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldFamiliesCount", DataBinding = new ExpressionDataBinding("DistinctItemCount([FamilyIDs])"), Area = FieldArea.DataArea, Caption = "# Family Groups", AllowedAreas = FieldAllowedAreas.DataArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldRecordCount", DataBinding = new DataSourceColumnBinding("RecordCount"), Area = FieldArea.DataArea, Visible = true, Caption = "# Subject-Info Links", Width = 100, AllowedAreas = FieldAllowedAreas.DataArea, SummaryType = FieldSummaryType.Count });
					break;
				case ETemplateGroupClass.EventAnlys:
					// Event analyses start with both Event Type and Event Title in the row area.
					// Neither has an AreaIndex, so their order there is left to the control.
					fields.Add(new PivotGridField() { Name = "fieldEVENTID", DataBinding = new DataSourceColumnBinding("EVENTID"), Area = FieldArea.FilterArea, Visible = false, Caption = "Event ID", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldItemType", DataBinding = new DataSourceColumnBinding("ItemType"), Area = FieldArea.RowArea, Caption = "Event Type", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldItemTitle", DataBinding = new DataSourceColumnBinding("ItemTitle"), Area = FieldArea.RowArea, Caption = "Event Title", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldItemInfoRating", DataBinding = new DataSourceColumnBinding("ItemInfoRating"), Area = FieldArea.FilterArea, Caption = "Event Info Rating", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldEventDate", DataBinding = new DataSourceColumnBinding("EventDate"), Area = FieldArea.FilterArea, Caption = "Event Date", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldEventYear", DataBinding = new DataSourceColumnBinding("EventYear"), Area = FieldArea.FilterArea, Caption = "Event Year", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldEventFullLocation", DataBinding = new DataSourceColumnBinding("EventFullLocation"), Area = FieldArea.FilterArea, Caption = "Event Detailed Location", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldEventLocation", DataBinding = new DataSourceColumnBinding("EventLocation"), Area = FieldArea.FilterArea, Caption = "Event Location", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldEventRevLocation0", DataBinding = new DataSourceColumnBinding("EventRevLocation0"), Area = FieldArea.FilterArea, Caption = "Rev Event Location 1", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldEventRevLocation1", DataBinding = new DataSourceColumnBinding("EventRevLocation1"), Area = FieldArea.FilterArea, Caption = "Rev Event Location 2", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldEventRevLocation2", DataBinding = new DataSourceColumnBinding("EventRevLocation2"), Area = FieldArea.FilterArea, Caption = "Rev Event Location 3", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldEventRevLocation3", DataBinding = new DataSourceColumnBinding("EventRevLocation3"), Area = FieldArea.FilterArea, Caption = "Rev Event Location 4", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldEventRevLocation4", DataBinding = new DataSourceColumnBinding("EventRevLocation4"), Area = FieldArea.FilterArea, Caption = "Rev Event Location 5", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldEventLocationDetail", DataBinding = new DataSourceColumnBinding("EventLocationDetail"), Area = FieldArea.FilterArea, Caption = "Event Location Detail", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldEventDescription", DataBinding = new DataSourceColumnBinding("EventDescription"), Area = FieldArea.FilterArea, Caption = "Event Description", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldIsMainEvent", DataBinding = new DataSourceColumnBinding("IsMainEvent"), Area = FieldArea.FilterArea, Caption = "Is main event in Info Record", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 160 });

					fields.Add(new PivotGridField() { Name = "fieldSubjectsCount", DataBinding = new ExpressionDataBinding("DistinctItemCount([SubjectIDs])"), Area = FieldArea.DataArea, Caption = "# Subjects", AllowedAreas = FieldAllowedAreas.DataArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldRecordCount", DataBinding = new DataSourceColumnBinding("RecordCount"), Area = FieldArea.DataArea, Visible = true, Caption = "# Events", Width = 100, AllowedAreas = FieldAllowedAreas.DataArea, SummaryType = FieldSummaryType.Count });
					break;
				case ETemplateGroupClass.FamilyAnlys:
					// Family Grid.
					fields.Add(new PivotGridField() { Name = "fieldFAMILYID", DataBinding = new DataSourceColumnBinding("FAMILYID"), Area = FieldArea.FilterArea, Visible = false, Caption = "Family ID", AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, SummaryType = FieldSummaryType.Count, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldItemTitle", DataBinding = new DataSourceColumnBinding("ItemTitle"), Area = FieldArea.RowArea, Caption = "Family", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });
					fields.Add(new PivotGridField() { Name = "fieldItemInfoRating", DataBinding = new DataSourceColumnBinding("ItemInfoRating"), Area = FieldArea.FilterArea, Caption = "Family Info Rating", SummaryType = FieldSummaryType.Count, AllowedAreas = FieldAllowedAreas.ColumnArea | FieldAllowedAreas.FilterArea | FieldAllowedAreas.RowArea, Width = 140 });

					fields.Add(new PivotGridField() { Name = "fieldSubjectsCount", DataBinding = new ExpressionDataBinding("DistinctItemCount([SubjectIDs])"), Area = FieldArea.DataArea, Caption = "# Subjects", AllowedAreas = FieldAllowedAreas.DataArea, Width = 100 });
					fields.Add(new PivotGridField() { Name = "fieldRecordCount", DataBinding = new DataSourceColumnBinding("RecordCount"), Area = FieldArea.DataArea, Visible = true, Caption = "# Family Groups", Width = 100, AllowedAreas = FieldAllowedAreas.DataArea, SummaryType = FieldSummaryType.Count });
					break;
			}

			return fields;
		}

		// At the start of the pivot, the most important column list item is the EventType.
		public override void GetData()
		{
			// With no analysis selected, or a group class not listed below, the pivot gets the
			// empty display source.
			if (_SelectedTreeItem == null)
			{
				GridItemsSet = _AnalysisService.GetAnalysisData(EAnalysisDataSourceTypes.EmptyDisplay);
				return;
			}

			switch (_SelectedTreeItem.GroupClass)
			{
				case ETemplateGroupClass.SourceAnlys:
					{
						GridItemsSet = _AnalysisService.GetAnalysisData(EAnalysisDataSourceTypes.SrcIRPivot);
						break;
					}
				case ETemplateGroupClass.SubjAnlys:
					{
						GridItemsSet = _AnalysisService.GetAnalysisData(EAnalysisDataSourceTypes.SubjIRPivot);
						break;
					}
				case ETemplateGroupClass.EventAnlys:
					{
						GridItemsSet = _AnalysisService.GetAnalysisData(EAnalysisDataSourceTypes.EventsPivot);
						break;
					}
				case ETemplateGroupClass.FamilyAnlys:
					{
						GridItemsSet = _AnalysisService.GetAnalysisData(EAnalysisDataSourceTypes.FamiliesPivot);
						break;
					}
				default:
					GridItemsSet = _AnalysisService.GetAnalysisData(EAnalysisDataSourceTypes.EmptyDisplay);
					break;
			}
		}

		/// <summary>
		/// Builds the default drill-down columns for CurrentDataSourceType. The headers of the
		/// first four composite columns change with the class; source and event analyses keep the
		/// default column 2 header. Source analyses add five source columns with IDs 4 to 8, three
		/// of them hidden, and subject analyses add Page and Line. Hidden columns carry
		/// PositionIndex -1.
		/// </summary>
		protected override MainGridSettings GetDefaultCompositeColumnSettings()
		{
			List<MainGridColumnSettings> lstGridColumns = new List<MainGridColumnSettings>();
			List<GridSortSettings> lstSortColumns = new List<GridSortSettings>();
			var mySettings = new MainGridSettings { Columns = lstGridColumns, SortDescriptions = lstSortColumns };

			string col0Name = "";
			string col1Name = "";
			string col2Name = @"Information Record" + System.Environment.NewLine + "(Record Details)";
			string col3Name = @"Info Rec Location" + System.Environment.NewLine + "(Other Surnames/Event Location)";
			string colpattern = "";
			switch(CurrentDataSourceType)
			{
				case ETemplateGroupClass.SourceAnlys:
					col0Name = "Source Name" + System.Environment.NewLine + "(Subject Name/Item Title)";
					col1Name = "Info Rec Date" + System.Environment.NewLine + "(Vital/Event Date)";
					colpattern = "Source /" + System.Environment.NewLine + "Confidence Rating";
					break;
				case ETemplateGroupClass.SubjAnlys:
					col0Name = "Subject Name" + System.Environment.NewLine + "(Name Appearing/Item Title)";
					col1Name = @"Subject Vital Dates" + System.Environment.NewLine + "(Info Rec/Event Date)";
					col2Name = @"Vital Event Locations" + System.Environment.NewLine + "(Information Record Details)";
					col3Name = @"Other Surnames" + System.Environment.NewLine + "(Info Rec/Event Locations)";
					colpattern = "Confidence Rating";
					break;
				case ETemplateGroupClass.EventAnlys:
					col0Name = "Event Title" + System.Environment.NewLine + "(Subject Name)";
					col1Name = @"Event Date" + System.Environment.NewLine + "(Subject Vitals)";
					col3Name = @"Event Location" + System.Environment.NewLine + "(Other Surnames)";
					colpattern = "Confidence Rating";
					break;
				case ETemplateGroupClass.FamilyAnlys:
					col0Name = "Family Title" + System.Environment.NewLine + "(Subject Name)";
					col1Name = @"Subject Vital Dates" + System.Environment.NewLine + "(Info Rec/Event Date)";
					col2Name = @"Vital Event Locations" + System.Environment.NewLine + "(Information Record Details)";
					col3Name = @"Other Surnames" + System.Environment.NewLine + "(Info Rec/Event Locations)";
					colpattern = "Confidence Rating";
					break;
				// Any other class, including Undetermined after a database change, returns the
				// settings with both lists empty.
				default:
					return mySettings;
			}


			// Setting up Default Composite Columns for Lists.
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "COLUMN0", HeaderText = col0Name,
				Width = 175, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 0, Visible = true, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 0, PositionIndex = 0, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "COLUMN1", HeaderText = col1Name,
				Width = 175, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 3, Visible = true, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 1, PositionIndex = 1, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "COLUMN2", HeaderText = col2Name,
				Width = 300, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 0, Visible = true, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 2, PositionIndex = 2, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "COLUMN3", HeaderText = col3Name,
				Width = 300, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 0, Visible = true, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 3, PositionIndex = 3,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left});

			// Source-only columns. Title and author are shown; article, collection and repository
			// are hidden until chosen.
			if (CurrentDataSourceType == ETemplateGroupClass.SourceAnlys)
			{
				lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "SOURCETITLE", HeaderText = "Source Title",
					Width = 350, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = 0,
					Visible = true, CtrlType = EInfoControlType.Label, AllowEditing = false, AllowSorting = true,
					ColumnID = 4, PositionIndex = 4, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
					DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left});
				lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "SourceAuthor", HeaderText = "Source Author",
					Width = 250, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = 0,
					Visible = true, CtrlType = EInfoControlType.Label, AllowEditing = false, AllowSorting = true,
					ColumnID = 5, PositionIndex = 5, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
					DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left});
				lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "ARTICLETITLE", HeaderText = "Article or Web Page Title",
					Width = 250, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = 0,
					Visible = false, CtrlType = EInfoControlType.Label, AllowEditing = false, AllowSorting = true,
					ColumnID = 6, PositionIndex = -1, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
					DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left});
				lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "COLLECTIONNAME", HeaderText = "Collection Name",
					Width = 250, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = 0,
					Visible = false, CtrlType = EInfoControlType.Label, AllowEditing = false, AllowSorting = true,
					ColumnID = 7, PositionIndex = -1, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
					DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left});
				lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "RepositoryName", HeaderText = "Repository Name",
					Width = 250, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = 0,
					Visible = false, CtrlType = EInfoControlType.Label, AllowEditing = false, AllowSorting = true,
					ColumnID = 8, PositionIndex = -1, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
					DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left});
			}

			// The user-field headers are read from the options each time the defaults are built,
			// so a renamed header shows up in newly built defaults.
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "USERFILEID", HeaderText = "Personal File #",
				Width = 150, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 1, Visible = true, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 9, PositionIndex = 6, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "ALTERNATEID", HeaderText = "Alternate ID",
				Width = 130, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 1, Visible = true, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 10, PositionIndex = 7, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "ALTFIELD1", HeaderText = _ConfigService.GetOptions().UserField1Header + System.Environment.NewLine + "(Subject)",
				Width = 130, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 1, Visible = false, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 10, PositionIndex = -1, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "ALTFIELD2", HeaderText = _ConfigService.GetOptions().UserField2Header + System.Environment.NewLine + "(Subject)",
				Width = 130, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 1, Visible = false, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 10, PositionIndex = -1, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "USERFIELD1", HeaderText = _ConfigService.GetOptions().IRUserField1Header + System.Environment.NewLine + "(Info Record)",
				Width = 130, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 1, Visible = false, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 10, PositionIndex = -1, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "USERFIELD2", HeaderText = _ConfigService.GetOptions().UserField2Header + System.Environment.NewLine + "(Info Record)",
				Width = 130, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 1, Visible = false, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 10, PositionIndex = -1, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});


			if (CurrentDataSourceType == ETemplateGroupClass.SubjAnlys)
			{
				lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "PAGE", HeaderText = "Page",
					Width = 65, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
					ToolPanelConditionType = 0, SortComparerType = 6, Visible = false, CtrlType = EInfoControlType.Label,
					AllowEditing = false, AllowSorting = true, ColumnID = 15, PositionIndex = -1, 
					SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
				lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "LINE", HeaderText = "Line",
					Width = 65, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
					ToolPanelConditionType = 0, SortComparerType = 6, Visible = false, CtrlType = EInfoControlType.Label,
					AllowEditing = false, AllowSorting = true, ColumnID = 16, PositionIndex = -1,
					SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			}

			// The rating column's header comes from colpattern, so source analyses show it as the
			// source and confidence rating.
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "ItemInfoRating",HeaderText = colpattern,
				Width = 100, TextAlignment = TextAlignment.Center, ToolPanelConditionType = 2, SortComparerType = 0,
				Visible = true, CtrlType = EInfoControlType.Label, AllowEditing = false, AllowSorting = true,
				ColumnID = 17, PositionIndex = 8, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "USERRATING", HeaderText = @"Info Record" + System.Environment.NewLine + "User Rating",
				Width = 100, TextAlignment = TextAlignment.Center, ToolPanelConditionType = 2, SortComparerType = 0,
				Visible = true, CtrlType = EInfoControlType.Label, AllowEditing = false, AllowSorting = true,
				ColumnID = 18, PositionIndex = 9, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "RATIONALE", HeaderText = "Rationale",
				Width = 150, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 0, Visible = false, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 19, PositionIndex = -1, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "INFORMANT", HeaderText = "Informant",
				Width = 150, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 0, Visible = false, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 20, PositionIndex = -1, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "EVIDENCEASSESSMENT", HeaderText = "Evidence Assessment",
				Width = 200, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 0, Visible = false, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 21, PositionIndex = -1, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "RIN", HeaderText = "External ID (RIN)",
				Width = 135, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 2, SortComparerType = 0, Visible = false, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 22, PositionIndex = -1, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "USERID", HeaderText = "User ID/ Reference",
				Width = 135, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 7, Visible = false, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 23, PositionIndex = -1, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "AFN", HeaderText = "Ancestral File No.",
				Width = 125, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0, SortComparerType = 0, Visible = false, CtrlType = EInfoControlType.Label,
				AllowEditing = false, AllowSorting = true, ColumnID = 24, PositionIndex = -1, 
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});
			lstGridColumns.Add(new MainGridColumnSettings(){ FieldName = "FSFT", HeaderText = "FamilySearch Family Tree ID",
				Width = 130, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = 0,
				Visible = false, CtrlType = EInfoControlType.Label, AllowEditing = false, AllowSorting = true,
				ColumnID = 25, PositionIndex = -1, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center});

			return mySettings;
		}



		/// <summary>
		/// Returns -1 for null. Otherwise the object is read as AnalysisPivotItemModel and its ID
		/// is returned.
		/// </summary>
		protected override long GetIDNumber(Object o)
		{
			if (o == null)
				return -1;

			BaseListItemModel m = o as AnalysisPivotItemModel;
			return m.ID;
		}
		/// <summary>
		/// Linear scan of GridItemsSet by ID. The first row whose ID matches gives its index, for
		/// example 3 for the fourth row, and -1 means no match.
		/// </summary>
		public override int GetListIndex(Object o)
		{
			for (int currRow = 0; currRow < GridItemsSet.Count; currRow++)
			{
				if (GridItemsSet[currRow].ID == (o as AnalysisPivotItemModel).ID)
					return currRow;
			}

			return -1;
		}

		/// <summary>
		/// Writes the current height to user settings and saves them immediately, clearing the
		/// dirty flag before the save.
		/// </summary>
		public void SaveHgtSettings()
		{
			Properties.Settings.Default.DrillDownHgt = XTools.ConvertGLToSettingsStr(_DrillDownHgt);
			DirtyHgtSettings = false;

			Properties.Settings.Default.Save();
		}

		private bool CanShowDrillDown(CellInfo arg)
		{
			// The command needs a pivot cell to act on.
			if (arg == null)
				return false;

			return true;
		}
		/// <summary>
		/// Restores the drill-down rows when the user returns to an analysis that has a saved
		/// focused cell. The cell is refocused and then checked against the pivot's selected cell
		/// information. A match rebuilds the rows, while a mismatch discards the stale selection.
		/// In every case the drilled analysis ID is updated and the three drill-down properties are
		/// raised.
		/// </summary>
		public void RestoreDrillDown()
		{
			// It's critical that the source data list be restored to the right source information.
			if (SelectedTreeItem.ItemID != _lastSelectedTreeItemDrilledDown)
			{
				if (_drillDownSelections.ContainsKey(SelectedTreeItem.ItemID))
				{
					// Focus is given, DoEvents runs, the saved cell is set, focus is given again
					// and DoEvents runs again. Running DoEvents between the steps lets queued UI
					// work finish before SelectedCellInfo is read below.
					if ((SupportedViews[0].View as PivotGridView).PivotControl.IsFocused == false)
					{
						(SupportedViews[0].View as PivotGridView).PivotControl.Focus();
						DBUtils.DoEvents();

						(SupportedViews[0].View as PivotGridView).PivotControl.FocusedCell = new System.Drawing.Point(_drillDownSelections[SelectedTreeItem.ItemID].X, _drillDownSelections[SelectedTreeItem.ItemID].Y);
						(SupportedViews[0].View as PivotGridView).PivotControl.Focus();

						DBUtils.DoEvents();
					}

					CellInfo cellInfo = (SupportedViews[0].View as PivotGridView).PivotControl.SelectedCellInfo;


					if (cellInfo != null && cellInfo.DrillDownDataSource != null)
					{
						// To make sure the focused cell matches the drill down cell.
						System.Drawing.Point backupPt = new System.Drawing.Point((SupportedViews[0].View as PivotGridView).PivotControl.FocusedCell.X, (SupportedViews[0].View as PivotGridView).PivotControl.FocusedCell.Y);
						// The rows are taken only when the control really focused the saved cell;
						// for a saved point (2,5), FocusedCell must also be (2,5).
						if (backupPt.X == _drillDownSelections[SelectedTreeItem.ItemID].X && backupPt.Y == _drillDownSelections[SelectedTreeItem.ItemID].Y)
						{
							SourceCellList = cellInfo.DrillDownDataSource.Cast<AnalysisPivotItemModel>().ToList();
							DrillDownItemsSet = BuildDrillDownItemsSet(SourceCellList);
						}
						else
						{
							// The saved cell no longer matches, for example after the data
							// changed. The selection is forgotten, the rows are blanked and the
							// highlight is removed.
							_drillDownSelections.Remove(SelectedTreeItem.ItemID);
							SourceCellList = null;
							DrillDownItemsSet = BuildDrillDownItemsSet(SourceCellList);
							ShowRowColHighlight = false;
						}
					}

				}
			}
			_lastSelectedTreeItemDrilledDown = SelectedTreeItem.ItemID;
			RaisePropertiesChanged("DrillDownActive");
			RaisePropertiesChanged("DrillDownHgt");
			RaisePropertiesChanged("ShowRowColHighlight");
			return;
		}
		/// <summary>
		/// Writes the backing flag directly rather than through DrillDownActive, so the current
		/// SourceCellList is kept and built into rows. The focused pivot cell is stored for the
		/// selected analysis, overwriting any earlier entry, and that analysis is recorded as the
		/// drilled one.
		/// </summary>
		public void ExecuteShowDrillDown(CellInfo cellInfo)
		{
			_drillDownActive = true;

			DrillDownItemsSet = BuildDrillDownItemsSet(SourceCellList);

			var backupPt = new System.Drawing.Point((SupportedViews[0].View as PivotGridView).PivotControl.FocusedCell.X, (SupportedViews[0].View as PivotGridView).PivotControl.FocusedCell.Y);

			if (_drillDownSelections.ContainsKey(SelectedTreeItem.ItemID))
					_drillDownSelections[SelectedTreeItem.ItemID] = backupPt;
			else
				_drillDownSelections.Add(SelectedTreeItem.ItemID, backupPt);
			ShowRowColHighlight = true;
			_lastSelectedTreeItemDrilledDown = SelectedTreeItem.ItemID;
			RaisePropertiesChanged("DrillDownActive");
			RaisePropertiesChanged("DrillDownHgt");
			RaisePropertiesChanged("ShowRowColHighlight");
		}

		private bool CanExportAnalysis()
		{
			// Export needs a selected analysis and at least one view.
			return SelectedTreeItem != null && SupportedViews.Count > 0;
		}

		/// <summary>
		/// Exports the shown analysis to an Excel workbook the user names and opens it: the view's
		/// Export to Excel button.
		/// </summary>
		private void ExecuteExportAnalysis()
		{
			// If the first view is not a pivot view, export does nothing.
			PivotGridView dataView = SupportedViews[0].View as PivotGridView;
			if (dataView == null)
				return;
			DevExpress.Xpf.Dialogs.DXSaveFileDialog saveDialog = new DevExpress.Xpf.Dialogs.DXSaveFileDialog();
			saveDialog.AddExtension = true;
			saveDialog.Title = "Select file to export to Excel:";
			saveDialog.DefaultExt = "xlsx";
			saveDialog.OverwritePrompt = true;
			saveDialog.ValidateNames = true;
			saveDialog.Filter = "Microsoft Excel Worksheet (*.xlsx)|*.xlsx";
			if (saveDialog.ShowDialog() == true)
			{
				dataView.PivotControl.ExportToXlsx(saveDialog.FileName);
				// The exported file is opened with whatever application the system associates with
				// .xlsx.
				System.Diagnostics.Process.Start(saveDialog.FileName);
			}
		}

		private bool CanResetDefaultLayout()
		{
			// Reset needs a selected analysis.
			if (SelectedTreeItem == null)
				return false;
			return true;
		}
		private void ExecuteResetDefaultLayout()
		{
			bool extractOk;

			long treeItemCode = SelectedTreeItem.ItemID;
			// Removes the stored custom column set whose COLUMNSETCODE equals the analysis ID,
			// through a parameterised query, then clears the in-memory custom text so
			// RefreshDisplay falls back to the default layout.
			_DataService.GetDataAccess().DeleteRecords<CUSTOMCOLUMNSET>("where COLUMNSETCODE = @TCode", new { TCode = treeItemCode });

			_SelectedTreeItem.CustomGridColumns = "";

			// With either Shift key held on a built-in layout, the default columns and caption are
			// also reloaded from the template group, undoing any Set As Default and rename.
			// User-defined layouts keep their own default.
			if ((Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift)))
			{
				if (_SelectedTreeItem.UserDefined == false)
				{
					TEMPLATEGROUP originalGroup = _DataService.GetTemplateGroupByCode(treeItemCode);
					if (originalGroup != null)
					{
						_SelectedTreeItem.DefaultGridColumns = originalGroup.DEFAULTCOLUMNS;
						_SelectedTreeItem.Caption = originalGroup.GROUPTITLE;
					}
				}
			}

			// ProcessViewNavigation runs after the layout text has been cleared.
			ProcessViewNavigation();
		}

		private bool CanShowFieldsList()
		{
			// Every link from the view list to the pivot field collection is checked, and an empty
			// field collection also disables the command.
			if (SupportedViews == null)
				return false;

			if (SupportedViews.Count == 0)
				return false;

			if ((SupportedViews[0].View as PivotGridView).PivotControl == null)
				return false;

			if ((SupportedViews[0].View as PivotGridView).PivotControl.Fields == null)
				return false;

			if ((SupportedViews[0].View as PivotGridView).PivotControl.Fields.Count == 0)
				return false;

			return true;
		}
		private void ExecuteShowFieldsList()
		{
			(SupportedViews[0].View as PivotGridView).PivotControl.ShowFieldList();
		}

		/// <summary>
		/// Called with the newly focused pivot cell. It is ignored while the drill-down is closed
		/// or a layout restore is in progress. Otherwise the rows are rebuilt from the current
		/// SourceCellList and the cell is stored for the selected analysis, replacing any earlier
		/// one.
		/// </summary>
		public void ResetDrillDownSelection(System.Drawing.Point focusedCell)
		{
			if (_drillDownActive == false)
				return;
			if (_pivotResetInProgress == true)
				return;

			_lastSelectedTreeItemDrilledDown = SelectedTreeItem.ItemID;
			// This is for when a new analysis is selected.
			DrillDownItemsSet = BuildDrillDownItemsSet(SourceCellList);
			if (_drillDownSelections.ContainsKey(SelectedTreeItem.ItemID))
				_drillDownSelections[SelectedTreeItem.ItemID] = focusedCell;
			else
				_drillDownSelections.Add(SelectedTreeItem.ItemID, focusedCell);
			ShowRowColHighlight = true;

		}
		public void ClearDrillDownSelection()
		{
			// Only acts while the drill-down is open. The rows are blanked only when this analysis
			// had a saved cell, but the highlight is turned off in either case.
			if (_drillDownActive == false)
				return;

			// This is for when a new analysis is selected.
			if (_drillDownSelections.ContainsKey(SelectedTreeItem.ItemID))
			{
				DrillDownItemsSet = null;
				_drillDownSelections.Remove(SelectedTreeItem.ItemID);
			}

			ShowRowColHighlight = false;
		}

		//Initialize menu items in the ContextMenu.
		public ContextMenu GetCtrlContextMenuItems()
		{
			// A new menu is built on every call, holding one item bound to ChooseColumnsCommand.
			ContextMenu cm = new ContextMenu();

			MenuItem mnu_ChooseCol = new MenuItem();
			mnu_ChooseCol.Header = "Choose Columns to display";
			mnu_ChooseCol.Command = ChooseColumnsCommand;

			cm.Items.Add(mnu_ChooseCol);

			return cm;
		}

		protected override void SetContextMenuItems()
		{
			// Needs the drill-down view at index 1. It receives the single-item context menu, and
			// DrillDownContextMenuItems gets the edit commands with Ctrl+E, Ctrl+S and Ctrl+L
			// gestures and a separator.
			if (SupportedViews != null && SupportedViews.Count > 1)
			{
				//Get view. 
				var drillDownView = SupportedViews[1].View as DrillDownView;
				drillDownView.ContextMenu = GetCtrlContextMenuItems();

				// Set up the Drill-Down View ContextMenu system.
				DrillDownContextMenuItems = new List<ContextMenuItem>();
				DrillDownContextMenuItems.Add(new ContextMenuItem() { Caption = "Edit Information Record", Command = EditInfoRecCommand, IsSeparator = false, Gesture = "Ctrl+E", GestureKey = Key.E, GestureModifiers = ModifierKeys.Control, IsCheckable = false, });
				DrillDownContextMenuItems.Add(new ContextMenuItem() { Caption = "Edit Subject Record", Command = EditSubjectCommand, IsSeparator = false, Gesture = "Ctrl+S", GestureKey = Key.S, GestureModifiers = ModifierKeys.Control, IsCheckable = false, });
				DrillDownContextMenuItems.Add(new ContextMenuItem() { Caption = "", Command = null, IsSeparator = true });
				DrillDownContextMenuItems.Add(new ContextMenuItem() { Caption = "Choose Columns to display", Command = ChooseColumnsCommand, Gesture = "Ctrl+L", GestureKey = Key.L, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false, });
			}
		}


		/// <summary>
		/// Turns pivot drill-down rows into drill-down tree rows for CurrentDataSourceType. A null
		/// list returns an empty collection before any busy message is sent. The pivot row objects
		/// are changed in place and reused as rows; subject analyses add a parent row per subject.
		/// A class not listed returns an empty set.
		/// </summary>
		private ObservableCollection<BaseListItemModel> BuildDrillDownItemsSet(List<AnalysisPivotItemModel> pivotSourceList)
		{
			ObservableCollection<BaseListItemModel> listItems = new ObservableCollection<BaseListItemModel>();

			if (pivotSourceList == null)
				return listItems;

			// Package the pivot root list into an information record list.
			bool capsEnabled = _ConfigService.GetOptions().ShowMonthAllCaps;
			EDateNameFormat monthsStyle = _ConfigService.GetOptions().MonthNameFormat;

			// Busy messages are sent and DoEvents runs so the indicator shows before the loop.
			// Lists over 10000 items get an extra warning line; 10001 items qualifies, 10000 does
			// not.
			Messenger.Default.Send(new BusyIndicatorStatusMessage() { ForMainWindow = true, Header = "Assembling drill down details...", ShowProgress = false, Progress = 0, IsBusy = true });

			DBUtils.DoEvents();
			Messenger.Default.Send(new UserMessage() { Message = "Assembling drill down details." });

			string preamblestr = string.Format("Processing {0} record items.", pivotSourceList.Count);
			if(pivotSourceList.Count>10000)
			{
				preamblestr += Environment.NewLine + "This may take a few minutes due to the large number of records.";
			}
			Messenger.Default.Send(new BusyIndicatorStatusMessage() { ForMainWindow = true, Header = preamblestr, ShowProgress = false, UpdateProgress = false, Progress = 10, IsBusy = true });
			DBUtils.DoEvents();

			switch (CurrentDataSourceType)
			{
				case ETemplateGroupClass.SourceAnlys:
					//REPO-> INFORECITEM -> SUBJECT
					//REPO-> INFORECITEM -> EVENT
					//REPO-> INFORECITEM -> FAMILY
					{
						// Fairly straightforward filter.
						foreach (AnalysisPivotItemModel item in pivotSourceList)
						{
							// Source analyses give a flat list; each row keeps its pivot object
							// and gets the source data type.
							item.AnalysisDataSourceType = EAnalysisDataSourceTypes.SrcIRPivot;
							// CHILDCOUNT follows the chosen drill-down field, which is what
							// CanExecuteTreeGridLoadCommand checks before a row can expand.
							switch (CurrentDrillDownFieldType)
							{
								case EAnalysisFieldType.Qty:
									item.CHILDCOUNT = item.RecordCount;
									break;
								case EAnalysisFieldType.Subjects:
									item.CHILDCOUNT = item.SubjectsCount;
									break;
								case EAnalysisFieldType.Events:
									item.CHILDCOUNT = item.EventsCount;
									break;
								case EAnalysisFieldType.Families:
									item.CHILDCOUNT = item.FamiliesCount;
									break;
							}

							// Within this case ModelType resolves to repos, which GetChildRecords
							// uses to pick its lookup by drill-down field type.
							switch (CurrentDataSourceType)
							{
								case ETemplateGroupClass.SourceAnlys:
									item.ModelType = (int)EListModelType.repos;
									break;
								case ETemplateGroupClass.SubjAnlys:
									item.ModelType = (int)EListModelType.Subj_InfoRec;
									break;
								case ETemplateGroupClass.EventAnlys:
									item.ModelType = (int)EListModelType.Event_IR;
									break;
								case ETemplateGroupClass.FamilyAnlys:
									item.ModelType = (int)EListModelType.Family_IR;
									break;
							}

							// The source ID is appended only when positive: title "Census" with
							// SOURCEID 12 gives "Census [12]".
							item.COLUMN0 = item.ItemTitle;
							if (item.SOURCEID > 0)
								item.COLUMN0 = item.ItemTitle + " [" + item.SOURCEID.ToString("F0", CultureInfo.InvariantCulture) + "]";

							item.COLUMN1 = ClzDateResources.FormatSingleDate(item.MONTH, EDateLanguage.dlEnglish, monthsStyle, capsEnabled, item.DAY, item.YEAR);
							item.COLUMN2 = item.FullInfoRecTitle + " [" + item.InfoRecID.ToString("F0", CultureInfo.InvariantCulture) + "]";
							item.COLUMN3 = item.PLACESUMMARY;
							item.VitalDatesSort = StringBuilderHelpers.BuildEventsSortDate(item.IRSORTDATE);

							listItems.Add(item);
						}

					}
					break;
				case ETemplateGroupClass.SubjAnlys:
					{
						// Rows are grouped by subject. The first row seen for a SUBJECTID creates
						// a level-0 parent row, and later rows for that subject become its
						// children, so parents appear in order of first appearance.
						Dictionary<Int64, AnalysisPivotItemModel> re_dictSubject = new Dictionary<long, AnalysisPivotItemModel>();

						//SUBJECT-> INFORECITEM
						foreach (AnalysisPivotItemModel item in pivotSourceList)
						{
							item.AnalysisDataSourceType = EAnalysisDataSourceTypes.SubjIRPivot;
							// There is no Subjects case here, so for that field type each row
							// keeps the CHILDCOUNT it already had.
							switch (CurrentDrillDownFieldType)
							{
								case EAnalysisFieldType.Qty:
									item.CHILDCOUNT = item.RecordCount;
									break;
								case EAnalysisFieldType.Events:
									item.CHILDCOUNT = item.EventsCount;
									break;
								case EAnalysisFieldType.Families:
									item.CHILDCOUNT = item.FamiliesCount;
									break;
							}
							item.CHILDNODES = new ObservableCollection<BaseListItemModel>();
							item.Level = 1;	// This is to get expander buttons where needed.
							item.ModelType = (int)EListModelType.Subj_InfoRec;
							// The name shown is the one in the record, with role and age.
							// GetSubjectAge can make up to five detail lookups per row, which is
							// one reason large lists are slow.
							item.COLUMN0 = StringBuilderHelpers.BuildActualNameStr(item.ActualSurname, item.ActualGivenName, item.ActualPrefix, item.ActualSuffix, item.ROLEDESC, GetSubjectAge(item));
							item.COLUMN1 = ClzDateResources.FormatSingleDate(item.MONTH, EDateLanguage.dlEnglish, monthsStyle, capsEnabled, item.DAY, item.YEAR);
							item.COLUMN2 = item.FullInfoRecTitle + " [" + item.InfoRecID.ToString("F0", CultureInfo.InvariantCulture) + "]";
							item.COLUMN3 = item.PLACESUMMARY;
							item.VitalDatesSort = item.IRSORTDATE;

							// The parent gets the subject ID as its own ID, the subject model type
							// and empty strings in place of null identifier fields, so these
							// columns show blanks.
							if (!re_dictSubject.ContainsKey(item.SUBJECTID))
							{
								re_dictSubject.Add(item.SUBJECTID, new AnalysisPivotItemModel());


								AnalysisPivotItemModel newSubItem = re_dictSubject[item.SUBJECTID];

								newSubItem.ID = item.SUBJECTID;
								newSubItem.SUBJECTID = item.SUBJECTID;
								newSubItem.Level = 0;
								newSubItem.AnalysisDataSourceType = EAnalysisDataSourceTypes.SubjIRPivot;




								newSubItem.ModelType = (int)EListModelType.subject;
								newSubItem.ALTERNATEID = item.ALTERNATEID != null ? item.ALTERNATEID : "";
								newSubItem.USERRATING = 0;
								newSubItem.RIN = item.RIN != null ? item.RIN : "";
								newSubItem.USERID = item.USERID != null ? item.USERID : "";
								newSubItem.AFN = item.AFN != null ? item.AFN : "";
								newSubItem.FSFT = item.FSFT != null ? item.FSFT : "";
								newSubItem.PAGE = "";
								newSubItem.LINE = "";
								newSubItem.ALTFIELD1 = item.ALTFIELD1 != null ? item.ALTFIELD1 : "";
								newSubItem.ALTFIELD2 = item.ALTFIELD2 != null ? item.ALTFIELD2 : "";
								newSubItem.SUBJECTDOCUMENTID = 0;
								// The parent's ID is appended to the name, for example "[7]" for
								// subject 7.
								newSubItem.COLUMN0 = StringBuilderHelpers.BuildNameStr(item.SubjectSurname, item.SubjectGivenName, item.SubjectPrefix, item.SubjectSuffix, item.SUBJECTTYPE) + " [" + item.SUBJECTID.ToString("F0", CultureInfo.InvariantCulture) + "]";
								newSubItem.COLUMN1 = item.SubjectVitalDates;
								newSubItem.COLUMN2 = item.SubjectVitalLocations;
								newSubItem.COLUMN3 = item.SubjectOtherNames;
								newSubItem.VitalDatesSort = item.SortDates;

								listItems.Add(newSubItem);

							}
							(re_dictSubject[item.SUBJECTID]).CHILDNODES.Add(item);

							(re_dictSubject[item.SUBJECTID]).CHILDCOUNT = (re_dictSubject[item.SUBJECTID]).CHILDNODES.Count;
						}
						break;
					}
				case ETemplateGroupClass.EventAnlys:
					//EVENT-> INFORECITEM -> SUBJECT
					//EVENT-> INFORECITEM -> FAMILY
					foreach (AnalysisPivotItemModel item in pivotSourceList)
					{
						// Event analyses give a flat list with Event_IR rows. Only the Qty and
						// Subjects field types set CHILDCOUNT.
						item.AnalysisDataSourceType = EAnalysisDataSourceTypes.EventsPivot;
						switch (CurrentDrillDownFieldType)
						{
							case EAnalysisFieldType.Qty:
								item.CHILDCOUNT = item.RecordCount;
								break;
							case EAnalysisFieldType.Subjects:
								item.CHILDCOUNT = item.SubjectsCount;
								break;

						}
						item.CHILDNODES = new ObservableCollection<BaseListItemModel>();
						item.ModelType = (int)EListModelType.Event_IR;
						item.COLUMN0 = item.ItemTitle;
						item.COLUMN1 = item.EventDate;
						item.COLUMN2 = item.FullInfoRecTitle + " [" + item.InfoRecID.ToString("F0", CultureInfo.InvariantCulture) + "]";
						item.COLUMN3 = item.EventLocation;
						item.VitalDatesSort = item.SortDates;
						listItems.Add(item);
					}
					break;
				case ETemplateGroupClass.FamilyAnlys:
					{
						foreach (AnalysisPivotItemModel item in pivotSourceList)
						{
							// Family analyses give a flat list of Family_IR rows set at level 1
							// for the expander. Only the Qty and Subjects field types set
							// CHILDCOUNT.
							item.AnalysisDataSourceType = EAnalysisDataSourceTypes.FamiliesPivot;
							switch (CurrentDrillDownFieldType)
							{
								case EAnalysisFieldType.Qty:
									item.CHILDCOUNT = item.RecordCount;
									break;
								case EAnalysisFieldType.Subjects:
									item.CHILDCOUNT = item.SubjectsCount;
									break;

							}
							item.CHILDNODES = new ObservableCollection<BaseListItemModel>();
							item.ModelType = (int)EListModelType.Family_IR;
							item.Level = 1;    // For expander button.
							item.COLUMN0 = item.ItemTitle;
							item.COLUMN1 = ClzDateResources.FormatSingleDate(item.MONTH, EDateLanguage.dlEnglish, monthsStyle, capsEnabled, item.DAY, item.YEAR);
							item.COLUMN2 = item.FullInfoRecTitle + " [" + item.InfoRecID.ToString("F0", CultureInfo.InvariantCulture) + "]";
							item.COLUMN3 = item.PLACESUMMARY;
							item.VitalDatesSort = item.IRSORTDATE;
							listItems.Add(item);
						}
						break;
					}
			}

			// The busy indicator is cleared only after the rows are built, at Background priority,
			// and the status message is emptied.
			Application.Current.Dispatcher.InvokeAsync(() => ClearBusyIndicator(), DispatcherPriority.Background);
			Messenger.Default.Send(new UserMessage() { Message = "" });

			return listItems;
		}

		/// <summary>
		/// Tries the stored age details in turn and keeps the first non-empty result: the age at
		/// the event, then the approximate age, then the current age, then years and months. An
		/// empty string means none was found.
		/// </summary>
		private string GetSubjectAge(AnalysisPivotItemModel subjitem)
		{
			string subjAgeStr = "";

			// Information Record Element: Age in Events
			subjAgeStr = _DataService.GetDataAccess().GetDetailContentItem(Constants.SUBJ_DOC_AGE_INFOTYPECODE, subjitem.SUBJECTDOCUMENTID);
			if (String.IsNullOrEmpty(subjAgeStr))
			{
				// Information Record Element: Approximate Age
				subjAgeStr = _DataService.GetDataAccess().GetDetailContentItem(Constants.SUBJ_DOC_AGERND5_INFOTYPECODE, subjitem.SUBJECTDOCUMENTID);
				int ibase = 0;
				if (subjAgeStr != null && int.TryParse(subjAgeStr.Trim(), out ibase))
				{
					// An approximate age above 15 is shown as a five-year band, so 20 gives
					// "20-24". Values of 15 or less, and text that does not parse, are shown as
					// stored.
					if (ibase > 15)
					{
						subjAgeStr = String.Format("{0}-{1}", ibase.ToString(), (ibase + 4).ToString());
					}
				}
			}

			if (String.IsNullOrEmpty(subjAgeStr))
			{
				// Information Record Element: Current Age
				subjAgeStr = _DataService.GetDataAccess().GetDetailContentItem(Constants.SUBJ_DOC_AGENEXT_INFOTYPECODE, subjitem.SUBJECTDOCUMENTID);
				int ibase = 0;
				if (subjAgeStr != null && int.TryParse(subjAgeStr.Trim(), out ibase))
				{
					// The current age is shown one lower, so 31 gives "30", and 1 gives "< 1".
					subjAgeStr = (ibase - 1).ToString();
					if (ibase == 1)
						subjAgeStr = "< 1";
				}
			}

			if (String.IsNullOrEmpty(subjAgeStr))
			{
				// Information Record Elements: Years and/or months
				string subjAgeYrsStr = _DataService.GetDataAccess().GetDetailContentItem(Constants.SUBJ_DOC_AGEYEAR_INFOTYPECODE, subjitem.SUBJECTDOCUMENTID);
				string subjAgeMonthsStr = _DataService.GetDataAccess().GetDetailContentItem(Constants.SUBJ_DOC_AGEMONTHS_INFOTYPECODE, subjitem.SUBJECTDOCUMENTID);
				// Years and months are combined when both exist, such as "3y 6m"; otherwise "3" or
				// "6m".
				if (!String.IsNullOrEmpty(subjAgeYrsStr) && !String.IsNullOrEmpty(subjAgeMonthsStr))
					subjAgeStr = subjAgeYrsStr + "y " + subjAgeMonthsStr + "m";
				else if (!String.IsNullOrEmpty(subjAgeYrsStr))
					subjAgeStr = subjAgeYrsStr;
				else if (!String.IsNullOrEmpty(subjAgeMonthsStr))
					subjAgeStr = subjAgeMonthsStr + "m";
			}
			return subjAgeStr;
		}

		protected override bool CanExecuteTreeGridLoadCommand(object parameter)
		{
			// No expansion is allowed while a load is running, or for rows whose CHILDCOUNT is 0
			// or less.
			if (_actionInProgress == true)
				return false;

			if ((parameter as TreeListNode).Content is BaseListItemModel item)
			{
				if (item.CHILDCOUNT <= 0)
					return false;
			}

			return true;
		}

		/// <summary>
		/// Loads a node's children on expansion. A child equal to the parent node's own item, by
		/// model type and ID, is skipped so the tree does not repeat the row it came from. Children
		/// with a positive CHILDCOUNT get an expand button and an empty placeholder entry in
		/// CHILDNODES. The in-progress flag and cursor are reset even after an error.
		/// </summary>
		protected override void ExecuteTreeGridLoadCommand(object parameter)
		{
			_actionInProgress = true;
			try
			{
				TreeListNode tNode = parameter as TreeListNode;

				Mouse.OverrideCursor = Cursors.Wait;

				var nodeItem = (tNode.Content as BaseListItemModel);

				ObservableCollection<BaseListItemModel> childRecords = GetChildRecords(nodeItem);


				// Existing nodes are cleared even when no child records come back, so the node
				// ends up empty.
				tNode.Nodes.Clear();

				BaseListItemModel parentItem = null;
				EListModelType parentItemType = EListModelType.none;
				long parentItemID = 0;
				if(tNode.ParentNode != null)
				{
					parentItem = (tNode.ParentNode.Content as BaseListItemModel);
					parentItemType = (EListModelType)(parentItem.ModelType);
					parentItemID = parentItem.ID;
				}
				if (childRecords != null)
				{
					nodeItem.CHILDNODES = childRecords;
					foreach (BaseListItemModel g in nodeItem.CHILDNODES)
					{
						if (parentItem != null && (EListModelType)(g.ModelType) == parentItemType && g.ID == parentItemID)
							continue;
						tNode.Nodes.Add(new TreeListNode()
						{
							Content = g,
							IsExpandButtonVisible = g.CHILDCOUNT <= 0 ? DevExpress.Utils.DefaultBoolean.False : DevExpress.Utils.DefaultBoolean.True
						});
						// The placeholder makes CHILDNODES non-empty, so GetChildRecords goes to
						// the service for this item when it is expanded later.
						if (g.CHILDCOUNT > 0)
							g.CHILDNODES.Add(new BaseListItemModel());
					}


				}

			}
			catch (System.Exception error)
			{
				LogUtil.LogException(error);
				_DialogService.ShowExceptionMessage("Error adding items to Drill Down View.", "Contact Fenvalix Support", error, true, null);
			}
			Mouse.OverrideCursor = null;
			_actionInProgress = false;
		}


		/// <summary>
		/// Chooses the lookup by the parent's model type. Repos rows fetch subjects, events or
		/// families by drill-down field type, with Qty treated as Subjects. Record-level rows fetch
		/// subjects or, for subject-record rows, event and family items. Returns null for a null
		/// parent or a type not listed.
		/// </summary>
		protected override ObservableCollection<BaseListItemModel> GetChildRecords(object parentItem)
		{
			if (parentItem == null)
				return null;

			long? extfileID = _DataService.GetCurrentExtFileID();

			BaseListItemModel ParentModel = (parentItem as BaseListItemModel);

			switch ((EListModelType)(ParentModel.ModelType))
			{
				case EListModelType.none:
					{
						return new ObservableCollection<BaseListItemModel>();
					}
				case EListModelType.repos:
					{
						switch (_currentDrillDownFieldType)
						{
							case EAnalysisFieldType.Qty:
							case EAnalysisFieldType.Subjects:
								return _AnalysisService.GetDrillDownSubjects(ParentModel, extfileID);
							case EAnalysisFieldType.Events:
								return _AnalysisService.GetDrillDownEventsByDocument(ParentModel);
							case EAnalysisFieldType.Families:
								return _AnalysisService.GetDrillDownFamiliesByDocument(ParentModel);
						}
						break;
					}
				case EListModelType.Subj_InfoRec:
					{
						return _AnalysisService.GetDrillDownEventFamilyItemsBySubject(ParentModel, false);
					}
				case EListModelType.Event_IR:
					{
						return _AnalysisService.GetDrillDownSubjects(ParentModel, extfileID);
					}
				case EListModelType.Family_IR:
					{
						return _AnalysisService.GetDrillDownSubjects(ParentModel, extfileID);
					}
				case EListModelType.subject:
					{
						// Subject parents built by BuildDrillDownItemsSet are
						// AnalysisPivotItemModel objects and already hold their grouped rows, so
						// those are returned. An empty CHILDNODES is also returned as it is. Other
						// subject nodes, such as those carrying the placeholder, are loaded from
						// the service.
						if (ParentModel.GetType() == typeof(AnalysisPivotItemModel) || (ParentModel.CHILDNODES != null && ParentModel.CHILDNODES.Count == 0))
							return ParentModel.CHILDNODES;

						return new ObservableCollection<BaseListItemModel>(_AnalysisService.GetDrillDownEventFamilyItemsBySubject(ParentModel, true));
					}
			}
			return null;
		}

		/// <summary>
		/// Drill-down column settings, the same collection as _TreeColSettings, which the column
		/// chooser edits.
		/// </summary>
		public override ObservableCollection<MainGridColumnSettings> ColumnSettings
		{
			get
			{
				return _TreeColSettings;
			}
			set
			{
				_TreeColSettings = value;

				RaisePropertyChanged("ColumnSettings");
			}
		}

		/// <summary>
		/// Composite column details are extracted before the dialog opens. On OK each column's
		/// visibility is set from its check box and the display is refreshed without the expand and
		/// collapse reset. Close runs after the dialog returns, whatever the result.
		/// </summary>
		protected override void ExecuteChooseColumns()
		{
			//Show dialog to choose columns.
			ColumnChooserView columnChooser = new ColumnChooserView();
			columnChooser.Owner = Application.Current.MainWindow;
			columnChooser.DataContext = this;
			//Extract column settings
			ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID() != null);
			if (columnChooser.ShowDialog() == true)
			{
				//Update Visibility based on user selection.
				foreach (MainGridColumnSettings column in ColumnSettings)
				{
					column.Visible = column.IsChecked;
				}
				//Refresh display.
				RefreshDisplay(false);
			}
			if (columnChooser != null)
				columnChooser.Close();
		}

		protected virtual bool CanExecuteEditInfoRec()
		{
			// Editing needs a selected drill-down row with a positive document ID and no editor
			// already open.
			if (SelectedCompItem == null || SelectedCompItem.DocID <= 0 || _EditorInUse == true)
				return false;

			return true;
		}
		protected void ExecuteEditInfoRec()
		{
			// _EditorInUse is set here before the request is sent, which blocks a second edit from
			// starting.
			if (_EditorInUse == true)
				return;
			_EditorInUse = true;

			ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID() != null);
			ExtractGridColumnDetails(_DataService.GetCurrentExtFileID() != null);

			EditExistingInfoRec();
		}

		protected virtual bool CanExecuteEditSubject()
		{
			// Editing a subject needs a positive SUBJECTID on the selected row and no editor
			// already open.
			if (SelectedCompItem == null || SelectedCompItem.SUBJECTID <= 0 || _EditorInUse == true)
				return false;

			return true;
		}
		protected void ExecuteEditSubject()
		{
			if (_EditorInUse == true)
				return;
			// Like ExecuteEditInfoRec, this sets the editor flag and extracts both column layouts
			// before sending the request.
			_EditorInUse = true;

			ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID() != null);
			ExtractGridColumnDetails(_DataService.GetCurrentExtFileID() != null);

			EditExistingSubject();
		}


		/// <summary>
		/// Sends an edit request for the selected row's subject, passing its ID and type, only when
		/// the subject ID is positive.
		/// </summary>
		private void EditExistingSubject()
		{
			if (SelectedCompItem != null && SelectedCompItem.SUBJECTID > 0)
			{
				Messenger.Default.Send(new EditRecordRequestMessage()
				{
					RecordClass = EOverlayScreenType.Subject,
					RecordID = SelectedCompItem.SUBJECTID,
					RecordType = SelectedCompItem.SUBJECTTYPE,
					IsNewItem = false
				});
			}
		}

		/// <summary>
		/// Sends an edit request for the selected row's information record, passing its document ID
		/// and template code, only when the document ID is positive.
		/// </summary>
		private void EditExistingInfoRec()
		{
			if (SelectedCompItem != null && SelectedCompItem.DocID > 0)
			{
				Messenger.Default.Send(new EditRecordRequestMessage()
				{
					RecordClass = EOverlayScreenType.Document,
					RecordID = SelectedCompItem.DocID,
					RecordType = SelectedCompItem.TEMPLATECODE,
					IsNewItem = false
				});
			}
		}
	}

}
