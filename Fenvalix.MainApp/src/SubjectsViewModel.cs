/*
 * Drives a subject list screen that can show either a flat grid or a composite tree. It builds on
 * NavigatedViewModel, which holds the shared selection state: _CurrentListType,
 * SelectedGridItem(s), SelectedCompItem(s) and _SelectedTreeItem. Nearly every override here first
 * reads that state to decide which selection to act on. Context menu commands lead into overrides
 * for comparing, merging, cloning, bulk-editing, exporting, editing, deleting and reporting, and
 * most of them pass the real work to the data service or send a Messenger message for other view
 * models to handle. The selected tree group sets the subject type that RefreshDataList loads, the
 * type given to new items, the extra search options and the composite column layout. Merges also
 * send a refresh string that MsgMonitor answers.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.Models;
using Fenvalix.ReportService;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;

namespace Fenvalix.MainApp
{
	/// <summary>
	/// Typed on SubjListItemModel, so GridItemsSet holds subject rows. Composite tree selections
	/// are plain objects and can also hold document rows, which is why many methods check the
	/// runtime type before casting.
	/// </summary>
	public class SubjectsViewModel : NavigatedViewModel<SubjListItemModel>, INavigatedViewModel
	{
		/// <summary>
		/// Shown as the "Compare Subjects" context menu entry. Its enabled state is recomputed only
		/// when InvalidateCommands raises CanExecuteChanged on it.
		/// </summary>
		public DelegateCommand CompareSubjectsCommand { get; set; }

		/// <summary>
		/// Sets the screen type, navigation class and tree title used by the base class. NavClass
		/// is also passed to the merge wizard in PerformMerge.
		/// </summary>
		public SubjectsViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService, IReportService reportService) : base(dataService, dialogService, configService, mediaService, reportService)
		{
			this._ThisViewDataType = EClzScreenTypes.Subjects;
			this.NavClass = ENavigation_Class.ncSubject;
			this.NavTreeTitle = "Subject Types";

			this.CompareSubjectsCommand = new DelegateCommand(ExecuteCompareSubjectsCommand, CanExecuteCompareSubjectsCommand);
		}
		
		/// <summary>
		/// Enables comparison for 1 to 99 selected items. In grid mode every selected row counts.
		/// In tree mode any DocListItemModel in the selection disables the command. Example: 3
		/// subjects gives true; 100 subjects gives false; 2 subjects plus 1 document gives false.
		/// Any other list type falls through to false.
		/// </summary>
		private bool CanExecuteCompareSubjectsCommand()
		{
			switch(_CurrentListType)
			{
				case EListControlTypes.Grid:
					if(SelectedGridItems != null && SelectedGridItems.Count > 0 && SelectedGridItems.Count < 100)
						return true;
					break;
				case EListControlTypes.Tree:
					if (SelectedCompItems != null)
					{
						bool invalid = false;
						// Every item is visited. A single document anywhere in the selection is
						// enough to mark the whole selection invalid.
						foreach (object o in SelectedCompItems)
						{
							if (o.GetType() == typeof(DocListItemModel))
								invalid = true;
						}
						if (!invalid && SelectedCompItems.Count > 0 && SelectedCompItems.Count < 100)
							return true;
					}
					break;
			}
			return false;
		}

		/// <summary>
		/// Collects the selected subjects, shows SubjectComparerView modally, and when the dialog
		/// returns true passes its SelectedSubjectIDs to PerformMerge. The busy indicator and wait
		/// cursor are set at the start and cleared on both exits. Any new early return must also
		/// reset them, or the main window is left showing busy.
		/// </summary>
		private void ExecuteCompareSubjectsCommand()
		{
			Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage() { IsBusy = true, Header = "Setting up subject comparison...", ForMainWindow = true });
			Mouse.OverrideCursor = Cursors.Wait;
			System.Collections.Generic.List<SubjListItemModel> subjs = new List<SubjListItemModel>();

			SubjectComparerView formComp;
			switch(_CurrentListType)
			{
				case EListControlTypes.Grid:
					if (SelectedGridItems != null)
					{
						// Grid rows are cast without a type check, so this relies on the grid
						// holding only SubjListItemModel rows.
						foreach (object o in SelectedGridItems)
							subjs.Add((SubjListItemModel)o);
					}
					break;
				case EListControlTypes.Tree:
					if (SelectedCompItems != null)
					{
						foreach (object o in SelectedCompItems)
						{
							// This is an exact type comparison. An object of a subclass matches
							// neither branch and is skipped without aborting.
							if (o.GetType() == typeof(SubjListItemModel))
								subjs.Add((SubjListItemModel)o);
							else if (o.GetType() == typeof(DocListItemModel))
							{
								// A document in the tree selection cancels the compare. The
								// indicator and cursor are reset here because this return skips
								// the reset at the end of the method.
								Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage() { IsBusy = false, Header = "", ForMainWindow = true });
								Mouse.OverrideCursor = null;
								return;
							}
						}
					}
					break;
			}

			formComp = new SubjectComparerView(subjs);
			// When no Application is running, the comparer is built but never shown, and control
			// drops to the busy-state reset.
			if (App.Current != null)
			{
				formComp.Owner = App.Current.MainWindow;

				if (formComp != null)
				{
					// ShowDialog blocks until the comparer closes. Only a true result leads to a
					// merge.
					if (formComp.ShowDialog() == true)
					{
						// The merge wizard opens while the comparer is still owned by the main
						// window. The comparer is detached and closed only after PerformMerge
						// returns.
						PerformMerge(formComp.SelectedSubjectIDs);
						formComp.Owner = null;
						formComp.Close();
						// On both outcomes the comparer is detached, closed and then sent
						// ShuttingDown, in that order.
						formComp.ShuttingDown();
					}
					else
					{
						if (formComp != null)
						{
							formComp.Owner = null;
							formComp.Close();
							formComp.ShuttingDown();
						}
					}
				}

				formComp = null;
			}

			Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage() { IsBusy = false, Header = "", ForMainWindow = true });
			Mouse.OverrideCursor = null;
		}

		/// <summary>
		/// Extends the base invalidation so the compare command's enabled state follows selection
		/// changes along with the inherited commands.
		/// </summary>
		public override void InvalidateCommands()
		{
			base.InvalidateCommands();
			this.CompareSubjectsCommand.RaiseCanExecuteChanged();
		}

		/// <summary>
		/// Turns the current selection into a record ID and record type for the base media viewer.
		/// Grid selections are always subjects. Tree selections can be subjects (read from
		/// SUBJECTID) or documents (read from the generic ID). The base viewer opens only when an
		/// ID above zero was found, so an empty selection or an unknown tree item type does
		/// nothing.
		/// </summary>
		protected override void OpenMediaViewer()
		{			
			// Reset first so an ID left over from an earlier call cannot open the viewer.
			_currentRecord = 0;
			switch (_CurrentListType)
			{
				case EListControlTypes.Grid:
					if (SelectedGridItem != null)
					{
						_currentRecord = SelectedGridItem.SUBJECTID;
						_CurrentsDataRecordType = EDataRecordTypes.Subject;
					}
					break;
				case EListControlTypes.Tree:
					if (SelectedCompItem != null)
					{
						if (SelectedCompItem.GetType() == typeof(SubjListItemModel))
						{
							// Tree subjects use SUBJECTID while tree documents use ID. Keep this
							// split in mind when adding item types.
							_currentRecord = ((SubjListItemModel)SelectedCompItem).SUBJECTID;
							_CurrentsDataRecordType = EDataRecordTypes.Subject;
						}
						else if (SelectedCompItem.GetType() == typeof(DocListItemModel))
						{
							_currentRecord = SelectedCompItem.ID;
							_CurrentsDataRecordType = EDataRecordTypes.Document;
						}
					}
					break;
			}

			if (_currentRecord > 0)
				base.OpenMediaViewer();
		}

		/// <summary>
		/// Builds the early census worksheet from the active list's selection and shows it without
		/// blocking. Any list type other than grid or tree returns before a form is created.
		/// </summary>
		protected override void DisplayEarlyCensusWksht()
		{
			EarlyCensusWorksheet form = null;
			switch (_CurrentListType)
			{
				case EListControlTypes.Grid:
					form = new EarlyCensusWorksheet(this.SelectedGridItems);
					break;
				case EListControlTypes.Tree:
					form = new EarlyCensusWorksheet(this.SelectedCompItems);
					break;
				default:
					return;
			}

			form.Owner = Application.Current.MainWindow;
			if (form != null)
			{
				// A worksheet that reports no data is dropped without being shown.
				if (form.HasData)
					form.Show();
				else
					form = null;
			}
		}

		/// <summary>
		/// Builds a record ID list and report grouping for the current selection and sends a
		/// RunReportMessage; the report itself runs wherever that message is received. In grid mode
		/// the template group is always subject reports, and the selected tree item supplies the
		/// special group. In tree mode the group comes from the first selected item's model type.
		/// The special group is set only when the deepest selected item is at level 1.
		/// </summary>
		protected override void RunReportItem()
		{
			List<long> recordIDList = new List<long>();
			switch(_CurrentListType)
			{
				case EListControlTypes.Grid:
					if (SelectedGridItems == null)
						return;
					// The typed foreach casts each selected object to SubjListItemModel. Report
					// selections use the generic ID, not SUBJECTID.
					foreach (SubjListItemModel subj in SelectedGridItems)
						recordIDList.Add(subj.ID);

					// SpecialTemplateGroup reads _SelectedTreeItem.ItemID, so a tree item must be
					// selected before a grid-mode report is requested.
					Messenger.Default.Send<RunReportMessage>(new RunReportMessage() { ForceAllRecords = false, RecordSelections = recordIDList.ToArray(), ReportID = null,
							EnableSelections = true, ReportType = EReportTypes.Record,
							ReportTemplateGroup = Constants.SUBJECT_REPORTS_GROUP, SpecialTemplateGroup = this._SelectedTreeItem.ItemID,
							ApplyFilter = _FilterActive });
					break;
				case EListControlTypes.Tree:
					if (SelectedCompItems == null)
						break;
					// Only the first selected item decides the template group. A mixed selection
					// is reported under the first item's group.
					EListModelType modelType = (EListModelType)((BaseListItemModel)SelectedCompItems[0]).ModelType;
					long reportTemplateGroup = 0;
					long specialTemplateGroup = 0;
					int highestLevel = 0;
					switch (modelType)
					{
						case EListModelType.CompGedcomExportView:
							reportTemplateGroup = Constants.REPOS_REPORTS_GROUP;
							break;
						case EListModelType.CompHeirChartExportView:
							reportTemplateGroup = Constants.SOURCE_REPORTS_GROUP;
							break;
						case EListModelType.CompFTMLExportView:
							reportTemplateGroup = Constants.INFOREC_REPORTS_GROUP;
							break;
						case EListModelType.subject:
							reportTemplateGroup = Constants.SUBJECT_REPORTS_GROUP;
							break;
						case EListModelType.project:
							reportTemplateGroup = Constants.PROJECT_REPORTS_GROUP;
							break;
						case EListModelType.researchobj:
							reportTemplateGroup = Constants.OBJECTIVE_REPORTS_GROUP;
							break;
						case EListModelType.task:
							reportTemplateGroup = Constants.TASK_REPORTS_GROUP;
							break;
						// These two model types, and any type not listed, leave
						// reportTemplateGroup at 0.
						case EListModelType.SubjTaskGridView:
						case EListModelType.SourceTaskGridView:
							break;
					}
					foreach (object o in SelectedCompItems)
					{
						recordIDList.Add(((BaseListItemModel)o).ID);
						// highestLevel ends as the largest Level in the selection. Example: levels
						// 1, 1, 1 give 1, so the special group is set. Levels 1 and 2 give 2, so
						// it stays 0.
						highestLevel = Math.Max(((BaseListItemModel)o).Level, highestLevel);
					}

					if (highestLevel == 1)
						specialTemplateGroup = this._SelectedTreeItem.ItemID;

					Messenger.Default.Send<RunReportMessage>(new RunReportMessage() { ForceAllRecords = false, RecordSelections = recordIDList.ToArray(), ReportID = null,
							
							EnableSelections = true, ReportType = EReportTypes.Record,
							ReportTemplateGroup = reportTemplateGroup, SpecialTemplateGroup = specialTemplateGroup,
							ApplyFilter = _FilterActive });
					break;
			}
		}

		/// <summary>
		/// Tells listeners whether a filter applies to subject reports. With a tree item selected,
		/// the given flag and that item's ID are passed on. With none, the message always reports
		/// the filter as inactive and uses the people group constant as the special group.
		/// </summary>
		protected override void SendFilterActivityMessage(bool filterActive)
		{
			if (this._SelectedTreeItem != null)
			{
				Messenger.Default.Send<FilterActivityMessage>(new FilterActivityMessage() { FilterActive = filterActive,
						ReportTemplateGroupCode = Constants.SUBJECT_REPORTS_GROUP, SpecialTemplateGroup = this._SelectedTreeItem.ItemID });
			}
			else
			{
				Messenger.Default.Send<FilterActivityMessage>(new FilterActivityMessage() { FilterActive = false,
						ReportTemplateGroupCode = Constants.SUBJECT_REPORTS_GROUP, SpecialTemplateGroup = Constants.PEOPLE_GROUP });
			}
		}

		/// <summary>
		/// Builds the context menus. The main grid (view 0) gets the small control menu, and
		/// ContextMenuItems is rebuilt from scratch. The composite view (view 1) gets its own
		/// separate small menu. The casts to MainGridView and CompositeView depend on the order set
		/// in SetupSupportedViews, so reordering those views breaks these casts.
		/// </summary>
		protected override void SetContextMenuItems()
		{
			if(SupportedViews.Count > 0)
			{
				((MainGridView)SupportedViews[0].View).ContextMenu = GetCtrlContextMenuItems(); // Setup ctrl context menu for Main Grid 
																								// separate set is to be applied to Comp grid later
				ContextMenuItems = new List<ContextMenuItem>();
				// Gesture holds the shortcut as text, and GestureKey with GestureModifiers hold
				// the same shortcut as key data. Change them together when editing a shortcut.
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Edit Item", Command = this.EditItemCommand, Gesture = "Ctrl+E", GestureKey = Key.E, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Bulk Edit Item(s)...", Command = this.BulkEditCommand, Gesture = "Ctrl+B", GestureKey = Key.B, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Delete Item(s)", Command = this.DeleteItemCommand, Gesture = "Delete", GestureKey = Key.Delete, GestureModifiers = ModifierKeys.None, IsSeparator = false, IsCheckable = false });
				// Add a separator
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "", Command = null, IsSeparator = true, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Export Item to Genealogy Programs", Command = this.ExportItemCommand, Gesture = "Ctrl+X", GestureKey = Key.X, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Generate Report", Command = this.RunReportCommand, Gesture = "Ctrl+R", GestureKey = Key.R, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Export All Items to Excel", Command = this.RunAllExcelCommand, Gesture = "Ctrl+A", GestureKey = Key.A, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Export Selected Item(s) to Excel", Command = this.RunSelectedExcelCommand, Gesture = "Ctrl+S", GestureKey = Key.S, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				// Add a separator
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "", Command = null, IsSeparator = true });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Compare Subjects", Command = this.CompareSubjectsCommand, Gesture = "Ctrl+J", GestureKey = Key.J, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Merge Item(s)", Command = this.MergeItemsCommand, Gesture = "Ctrl+M", GestureKey = Key.M, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Clone (to Split Subject Persona)", Command = this.CloneItemCommand, Gesture = "Ctrl+C", GestureKey = Key.C, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				// Add a separator
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "", Command = null, IsSeparator = true, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem()
				{
					Caption = "View all linked media", AltCaption = "Collect and view all linked media", Command = this.OpenMediaViewCommand, IsSeparator = false, IsCheckable = false,
					Gesture = "Ctrl+K", GestureKey = Key.K, GestureModifiers = ModifierKeys.Control
				});
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Open Media Explorer", AltCaption = "Open Media Explorer", Command = this.MediaUseViewerCommand, IsSeparator = false, IsCheckable = false, Gesture = "Ctrl+U", GestureKey = Key.U, GestureModifiers = ModifierKeys.Control });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Display Early Censuses", AltCaption = "Open Early Census Worksheet", Command = this.OpenEarlyCensusWorksheetCommand, IsSeparator = false, IsCheckable = false, Gesture = "Ctrl+W", GestureKey = Key.W, GestureModifiers = ModifierKeys.Control });
				// Add a separator
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "", Command = null, IsSeparator = true, IsCheckable = false });
				// The toolbar and group-by entries are checkable. CheckProperty names the
				// view-model property that holds their checked state, and their captions come from
				// base-class fields.
				ContextMenuItems.Add(new ContextMenuItem() { Caption = _toolBarCaption, AltCaption = _toolBarAltCaption, Command = this.ShowToolbarCommand, IsSeparator = false, IsCheckable = true, CheckProperty = "ShowToolBar" });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = _groupByCaption, AltCaption = _groupByAltCaption, Command = this.ShowGroupByCommand, IsSeparator = false, IsCheckable = true, CheckProperty = "ShowGroupBy" });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Choose Columns to display", Command = this.ChooseColumnsCommand, Gesture= "Ctrl+L", GestureKey= Key.L, GestureModifiers= ModifierKeys.Control,  IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Apply Best Fit - All columns", Command = this.BestFitColumnsCommand, Gesture = "Ctrl+F", GestureKey = Key.F, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
			}

			if(SupportedViews.Count > 1)
			{
				((CompositeView)SupportedViews[1].View).ContextMenu = GetCtrlContextMenuItems();  // Setup ctrl context menu for Comp grid seperately from Main grid
			}
		}

		/// <summary>
		/// Each call creates a new ContextMenu, so the main grid and the composite view never share
		/// one menu instance.
		/// </summary>
		public ContextMenu GetCtrlContextMenuItems()
		{
		  return new ContextMenu()
		  {
			  Items = 
			{
				new MenuItem() { Header = "Open Media Explorer", Command = this.MediaUseViewerCommand },
				new MenuItem() { Header = "Choose Columns to display", Command = this.ChooseColumnsCommand },
				new MenuItem() { Header = "Apply Best Fit - All columns", Command = this.BestFitColumnsCommand },
			}
			};          
		}
		
		/// <summary>
		/// Registers the two views in a fixed order: index 0 is the main grid and index 1 the
		/// composite view. SetContextMenuItems depends on this order.
		/// </summary>
		protected override void SetupSupportedViews()
		{
			SupportedViews.Add(new ViewVM()
			{
				View = new MainGridView() { },
				ViewDisplay = "SubjGridView",
				ViewType = typeof(MainGridView),
				ViewModelType = typeof(SubjectsViewModel)
			});
			SupportedViews.Add(new ViewVM()
			{
				View = new CompositeView() { },
				ViewDisplay = "SubjCompositeView",
				ViewType = typeof(CompositeView),
				ViewModelType = typeof(SubjectsViewModel)
			});
		}

		/// <summary>
		/// After the base handling, the list is reloaded when the subjects refresh string arrives.
		/// PerformMerge and MergeItems2 send this same string. The comparison is exact and
		/// case-sensitive, so both sides must use identical text.
		/// </summary>
		protected override void MsgMonitor(string action)
		{
			base.MsgMonitor(action);

			if (action == "REFRESH THE SUBJECTS LIST")
			{
				RefreshDisplay(false);
			}
		}

		/// <summary>
		/// Supplies the data service's subject list to the base class. RefreshDataList asks the
		/// same service to reload it.
		/// </summary>
		protected override ObservableCollection<SubjListItemModel> GetGridList()
		{
			return this._DataService.GetSubjGridList();
		}

		/// <summary>
		/// Maps the selected tree group to a subject type, asks the data service to reload for that
		/// type and the current list type, then raises GridItemsSet changed so bound views read the
		/// data again. _SelectedTreeItem must be non-null. The busy indicator is turned on before
		/// the load and off after it.
		/// </summary>
		protected override void RefreshDataList()
		{
			// Reset first so that a group matching none of the constants below loads with None
			// rather than the previous type.
			this._SubjectType = ESubjectType.None;

			this.SetBusyIndicator(true, true, "Loading Data...");

			long selectionID = this._SelectedTreeItem.ItemID;

			if (selectionID == Constants.PEOPLE_GROUP)
				this._SubjectType = ESubjectType.Standard;
			else if (selectionID == Constants.BUSINESSES_GROUP)
				this._SubjectType = ESubjectType.Business;
			else if (selectionID == Constants.BUILDINGS_GROUP)
				this._SubjectType = ESubjectType.Building;
			else if (selectionID == Constants.SHIPS_GROUP)
				this._SubjectType = ESubjectType.CensusTask;
			else if (selectionID == Constants.ARTIFACTS_GROUP)
				this._SubjectType = ESubjectType.SurveyTask;

			// The subject type is passed as its int value together with the active list type.
			this._DataService.RefreshSubjectsList((int)this._SubjectType, this._CurrentListType);

			base.RaisePropertyChanged("GridItemsSet");
			this.SetBusyIndicator(false, true, "Loading Data...");
		}

		/// <summary>
		/// A new item needs a selected tree group, because AddNewItem reads the record type from
		/// it. Any other list type returns false.
		/// </summary>
		protected override bool CanExecuteNewItem()
		{
			switch (_CurrentListType)
			{
				case EListControlTypes.Grid:
				case EListControlTypes.Tree:
					if(this._SelectedTreeItem != null)
						return true;
					break;
				default:
					break;
			}
			return false;
		}

		/// <summary>
		/// Copies a value into one destination field (AlternateID, UserField1 or UserField2) of
		/// each chosen subject. The value comes from another field of the same subject or from
		/// fixed text. Items whose destination is empty, or already equals the source ignoring
		/// case, are updated directly. The rest are conflicts, which the user can approve one by
		/// one. Each updated subject is changed in memory and saved through UpdateSubjectAltID. The
		/// list reloads on every path past the guard, including cancel.
		/// </summary>
		protected override void BulkEditItem(ObservableCollection<object> items)
		{
			if (items == null || items.Count == 0)
				return;

			string value = string.Empty;
			BulkEditorView bvw = new BulkEditorView(ENavigation_Class.ncSubject);
			bvw.Owner = Application.Current.MainWindow;
			BulkEditorViewModel bvm = (BulkEditorViewModel)bvw.DataContext;
			// RecordCount gives the editor the number of records that the edit will cover.
			bvm.RecordCount = items.Count;

			if (bvw.ShowDialog() == true)
			{
				// Both source and destination must be chosen. Otherwise nothing is written, but
				// cleanup, close and reload still run below.
				if (bvm.SubjectSrcTypeSelection != null && bvm.SubjectDestTypeSelection != null)
				{
					ObservableCollection<SubjListItemModel> updateItems = new ObservableCollection<SubjListItemModel>();
					ObservableCollection<SubjListItemModel> conflictItems = new ObservableCollection<SubjListItemModel>();

					EBulkRecordType srcType = (EBulkRecordType)bvm.SubjectSrcTypeSelection.ID;
					EBulkRecordType destType = (EBulkRecordType)bvm.SubjectDestTypeSelection.ID;
					string srcValue = string.Empty;
					string destValue = string.Empty;

					// First, sort based on whether the destination type is empty or not
					foreach (SubjListItemModel sub in items)
					{
						// The same source-field lookup appears three times in this method: when
						// sorting, when listing conflicts and when writing. A change to the
						// supported source fields must be made in all three.
						switch (srcType)
						{
							case EBulkRecordType.AlternateID:
								srcValue = sub.ALTERNATEID;
								break;
							case EBulkRecordType.UserField1:
								srcValue = sub.ALTFIELD1;
								break;
							case EBulkRecordType.UserField2:
								srcValue = sub.ALTFIELD2;
								break;
							case EBulkRecordType.ExtRIN:
								srcValue = sub.RIN;
								break;
							case EBulkRecordType.ExtUserID:
								srcValue = sub.USERID;
								break;
							case EBulkRecordType.ExtAncsFileNo:
								srcValue = sub.AFN;
								break;
							case EBulkRecordType.ExtFSFTID:
								srcValue = sub.FSFTID;
								break;
							case EBulkRecordType.Fixed:
								srcValue = (bvm.FixedSubjText == null ? string.Empty : bvm.FixedSubjText);
								break;
							default:
								srcValue = string.Empty;
								break;
						}

						// Only three destination fields are read. Any other destination type reads
						// as empty, so every item goes to updateItems.
						switch (destType)
						{
							case EBulkRecordType.AlternateID:
								destValue = sub.ALTERNATEID;
								break;
							case EBulkRecordType.UserField1:
								destValue = sub.ALTFIELD1;
								break;
							case EBulkRecordType.UserField2:
								destValue = sub.ALTFIELD2;
								break;
							default:
								destValue = string.Empty;
								break;
						}

						// Example: destination "A12" with source "a12" compares equal ignoring
						// case, so the item is updated. Destination "A12" with source "B7" becomes
						// a conflict. A null or empty destination is always updated.
						if(String.IsNullOrEmpty(destValue))
							updateItems.Add(sub);
						else if (String.Compare(srcValue, destValue, true) == 0)
							updateItems.Add(sub);
						else
							conflictItems.Add(sub);
					}

					if(conflictItems.Count > 0)
					{
						BulkEditConflictsView cvw = new BulkEditConflictsView();
						cvw.Owner = Application.Current.MainWindow;
						bvm.ConflictsList = new ObservableCollection<BulkEditConflictModel>();

						// i is each conflict's position in conflictItems. ItemPsn carries that
						// position so approved conflicts can be matched back to their subjects
						// after the dialog.
						int i = 0;
						foreach (SubjListItemModel sub in conflictItems)
						{
							switch (srcType)
							{
								case EBulkRecordType.AlternateID:
									srcValue = sub.ALTERNATEID;
									break;
								case EBulkRecordType.UserField1:
									srcValue = sub.ALTFIELD1;
									break;
								case EBulkRecordType.UserField2:
									srcValue = sub.ALTFIELD2;
									break;
								case EBulkRecordType.ExtRIN:
									srcValue = sub.RIN;
									break;
								case EBulkRecordType.ExtUserID:
									srcValue = sub.USERID;
									break;
								case EBulkRecordType.ExtAncsFileNo:
									srcValue = sub.AFN;
									break;
								case EBulkRecordType.ExtFSFTID:
									srcValue = sub.FSFTID;
									break;
								case EBulkRecordType.Fixed:
									srcValue = (bvm.FixedSubjText == null ? string.Empty : bvm.FixedSubjText);
									break;
								default:
									srcValue = string.Empty;
									break;
							}

							switch (destType)
							{
								case EBulkRecordType.AlternateID:
									destValue = sub.ALTERNATEID;
									break;
								case EBulkRecordType.UserField1:
									destValue = sub.ALTFIELD1;
									break;
								case EBulkRecordType.UserField2:
									destValue = sub.ALTFIELD2;
									break;
								default:
									destValue = string.Empty;
									break;
							}

							bvm.ConflictsList.Add(new BulkEditConflictModel()
							{
								ID = sub.ID,
								NavClass = ENavigation_Class.ncSubject,
								OrigValue = destValue,
								NewValue = srcValue,
								ItemPsn = i
							});

							i++;
						}

						// Cleared before the conflicts dialog opens. After an OK result, the loop
						// below reads the user's choices back from it.
						bvm.SelectedConflicts = null;
						bvm.ConflictsHeader = "The following subject records already have ID values that will be overwritten by the new value. Select (checkbox) those records which should still be changed.";

						// Show this form
						if (cvw.ShowDialog() == true)
						{
							// Selected items to overwrite -- Add them to the updateItems list

							foreach (BulkEditConflictModel conf in bvm.SelectedConflicts)
							{
								// ItemPsn is the index set above. Example: conflicts [S5, S9] get
								// positions 0 and 1, so approving the second adds S9.
								updateItems.Add(conflictItems[conf.ItemPsn]);
							}
						}
						// The conflicts dialog is closed whether or not the user confirmed it.
						cvw.Close();
					}

					foreach (SubjListItemModel sub in updateItems)
					{
						switch (srcType)
						{
							case EBulkRecordType.AlternateID:
								srcValue = sub.ALTERNATEID;
								break;
							case EBulkRecordType.UserField1:
								srcValue = sub.ALTFIELD1;
								break;
							case EBulkRecordType.UserField2:
								srcValue = sub.ALTFIELD2;
								break;
							case EBulkRecordType.ExtRIN:
								srcValue = sub.RIN;
								break;
							case EBulkRecordType.ExtUserID:
								srcValue = sub.USERID;
								break;
							case EBulkRecordType.ExtAncsFileNo:
								srcValue = sub.AFN;
								break;
							case EBulkRecordType.ExtFSFTID:
								srcValue = sub.FSFTID;
								break;
							case EBulkRecordType.Fixed:
								srcValue = (bvm.FixedSubjText == null ? string.Empty : bvm.FixedSubjText);
								break;
							default:
								srcValue = string.Empty;
								break;
						}

						// The destination is updated in memory so the row matches the saved value.
						// Other destination types change nothing locally but still reach the data
						// service.
						switch (destType)
						{
							case EBulkRecordType.AlternateID:
								sub.ALTERNATEID = srcValue;
								break;
							case EBulkRecordType.UserField1:
								sub.ALTFIELD1 = srcValue;
								break;
							case EBulkRecordType.UserField2:
								sub.ALTFIELD2 = srcValue;
								break;
							default:
								break;
						}
						value = srcValue;
						// Saved per subject by SUBJECTID. The destination type tells the service
						// which field to write.
						this._DataService.UpdateSubjectAltID(sub.SUBJECTID, value, destType);
					}
				}
			}
			// Runs after the dialog on every path, confirmed or cancelled, followed by a full
			// reload.
			bvm.Cleanup();
			bvw.Close();
			this.RefreshDataList();
		}

		/// <summary>
		/// Casts every item to SubjListItemModel and passes their SUBJECTIDs to the shared merge
		/// flow.
		/// </summary>
		protected override void MergeItems(ObservableCollection<object> items)
		{
			// Setup subject ID list
			List<long> subjs = new List<long>();
			foreach (SubjListItemModel item in items)
				subjs.Add(item.SUBJECTID);

			PerformMerge(subjs);
		}

		/// <summary>
		/// Shared by the compare command and MergeItems. If Setup returns false, the wizard is not
		/// shown and nothing reloads, but it is still detached and closed. After the wizard, a
		/// positive RecordID is looked up in the active list, and when DisplayRecord is set an edit
		/// request is sent. Once Setup succeeds, the list reloads and the refresh string is sent
		/// whether or not anything was merged.
		/// </summary>
		private void PerformMerge(List<long> subjs)
		{
			MergeWizardView vw = new MergeWizardView();
			vw.Owner = App.Current.MainWindow;
			if (vw.Setup(subjs, this.NavClass))
			{
				// Show the wizard for merge/split
				vw.ShowDialog();

				if (vw.RecordID > 0)
				{
					// Switch to and select an item in grid view
					switch (_CurrentListType)
					{
						case EListControlTypes.Grid:
							// The search runs only when nothing is selected. An existing selection
							// is kept, and its SUBJECTTYPE is the one placed in the edit request.
							if (SelectedGridItem == null)
							{
								foreach (SubjListItemModel piItem in GridItemsSet)
								{
									if (piItem.SUBJECTID == vw.RecordID)
									{
										SelectedGridItem = piItem;
										break;
									}
								}
							}

							if (SelectedGridItem != null && vw.DisplayRecord)
								Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage() { RecordClass = EOverlayScreenType.Subject, RecordID = vw.RecordID, RecordType = SelectedGridItem.SUBJECTTYPE, IsNewItem = false });
							break;
						case EListControlTypes.Tree:
							if (SelectedCompItem == null)
							{
								foreach (SubjListItemModel piItem in GridItemsSet)
								{
									// GridItemsSet is typed to SubjListItemModel, so this check
									// only excludes subclass instances.
									if (piItem.GetType() == typeof(SubjListItemModel))
									{
										if (piItem.SUBJECTID == vw.RecordID)
										{
											SelectedCompItem = piItem;
											break;
										}
									}
								}
							}

							if (SelectedCompItem != null)
							{
								if (SelectedCompItem.GetType() == typeof(SubjListItemModel))
								{
									if(vw.DisplayRecord)
										Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage() { RecordClass = EOverlayScreenType.Subject, RecordID = vw.RecordID, RecordType = ((SubjListItemModel)SelectedCompItem).SUBJECTTYPE, IsNewItem = false });
								}
							}
							break;
					}
				}

				RefreshDataList();
				// Sent so that subject screens handling it in MsgMonitor reload their lists.
				Messenger.Default.Send<string>("REFRESH THE SUBJECTS LIST");
			}

			vw.Owner = null;
			vw.Close();
		}

		/// <summary>
		/// Generic merge for a composite selection. The record class and the cast for every item
		/// come from the first selected item's runtime type: document, subject, source or
		/// repository. If that type is none of these, navClass stays ncHome and the method returns
		/// without opening the wizard. After a merge, document and subject results can be opened
		/// for editing and trigger refresh strings; source and repository merges only reload this
		/// list.
		/// </summary>
		protected override void MergeItems2(ObservableCollection<object> items)
		{
			// Setup record ID list
			List<long> records = new List<long>();
			long? recordType = null;
			ENavigation_Class navClass = ENavigation_Class.ncHome;

			foreach (object item in items)
			{
				// The check reads SelectedCompItems[0], not the current item, so every item is
				// cast to the first item's type.
				if (SelectedCompItems[0].GetType() == typeof(DocListItemModel))
				{
					recordType = ((DocListItemModel)item).TEMPLATECODE;
					records.Add(((DocListItemModel)item).DOCUMENTID);
					navClass = ENavigation_Class.ncDocument;
				}
				else if (SelectedCompItems[0].GetType() == typeof(SubjListItemModel))
				{
					recordType = ((SubjListItemModel)item).SUBJECTTYPE;
					records.Add(((SubjListItemModel)item).SUBJECTID);
					navClass = ENavigation_Class.ncSubject;
				}
				else if (SelectedCompItems[0].GetType() == typeof(SourceListItemModel))
				{
					recordType = ((SourceListItemModel)item).SOURCETEMPLATECODE;
					records.Add(((SourceListItemModel)item).SOURCEID);
					navClass = ENavigation_Class.Source;
				}
				else if (SelectedCompItems[0].GetType() == typeof(ReposListItemModel))
				{
					// Repositories supply no record type, so recordType stays null for them.
					records.Add(((ReposListItemModel)item).REPOSITORYID);
					navClass = ENavigation_Class.ncRepository;
				}
			}

			if (navClass == ENavigation_Class.ncHome)
				return;

			MergeWizardView vw = new MergeWizardView();
			vw.Owner = App.Current.MainWindow;
			if (vw.Setup(records, navClass))
			{
				// Show the wizard for merge/split
				vw.ShowDialog();

				if (vw.RecordID > 0)
				{
					// Switch to and select an item in grid view
					switch (navClass)
					{
						case ENavigation_Class.ncDocument:
							// The grid selection is cleared for a document merge, since the grid
							// holds only subjects.
							SelectedGridItem = null;
							if(vw.DisplayRecord)
								Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage() { RecordClass = EOverlayScreenType.Document, RecordID = vw.RecordID, RecordType = recordType, IsNewItem = false });
							break;
						case ENavigation_Class.ncSubject:
							foreach (SubjListItemModel piItem in GridItemsSet)
							{
								if (piItem.SUBJECTID == vw.RecordID)
								{
									SelectedGridItem = piItem;
									break;
								}
							}

							if (SelectedGridItem != null && vw.DisplayRecord)
								Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage() { RecordClass = EOverlayScreenType.Subject, RecordID = vw.RecordID, RecordType = SelectedGridItem.SUBJECTTYPE, IsNewItem = false });

							break;
					}

					RefreshDataList();
					// The documents refresh is sent when either the merged records or this screen
					// are documents. The subjects refresh follows the same rule. A subject merge
					// on this screen therefore sends only the subjects string.
					if (navClass == ENavigation_Class.ncDocument || this.NavClass == ENavigation_Class.ncDocument)
						Messenger.Default.Send<string>("REFRESH THE DOCUMENTS LIST");
					if (navClass == ENavigation_Class.ncSubject || this.NavClass == ENavigation_Class.ncSubject)
						Messenger.Default.Send<string>("REFRESH THE SUBJECTS LIST");
				}
			}

			vw.Close();
			vw.Owner = null;
			vw = null;
		}

		/// <summary>
		/// Clones only the first item, however many are selected. On success it shows a notice and
		/// reloads; a false result does nothing visible here.
		/// </summary>
		protected override void CloneItems(ObservableCollection<object> items)
		{
			if (items == null || items.Count == 0)
				return;
			
			if (_DataService.CloneSubject(((SubjListItemModel)items[0]).SUBJECTID))
			{
				_DialogService.ShowInfoMessage("Edit both the original and cloned subjects to eliminate links that do not apply.", "Successful Clone Operation");
				RefreshDataList();
			}
		}

		/// <summary>
		/// Sends an export request for exactly one record. In grid mode only Standard subjects can
		/// be exported, and more than one selected row gives a warning. In tree mode documents of
		/// any template can be exported, but subjects only when Standard. With no selection nothing
		/// happens.
		/// </summary>
		protected override void ExportItem()
		{
			switch(_CurrentListType)
			{
				case EListControlTypes.Grid:
					if(this.SelectedGridItem != null)
					{
						if(this.SelectedGridItem.SUBJECTTYPE == (long)ESubjectType.Standard)
						{
							// SelectedGridItem is checked for null, but the count comes from
							// SelectedGridItems.
							if (this.SelectedGridItems.Count > 1)
							{
								_DialogService.ShowWarningMessage("Only one item can be exported at a time.", "Selection Warning");
								break;
							}
							else
								Messenger.Default.Send<ExportRecordRequestMessage>(new ExportRecordRequestMessage() { RecordClass = EOverlayScreenType.Subject, RecordID = this.SelectedGridItem.SUBJECTID, RecordType = this.SelectedGridItem.SUBJECTTYPE, LastExport = this.SelectedGridItem.ExportDate, LastUpdate = this.SelectedGridItem.UPDATEDDATE });
						}
						else
							_DialogService.ShowWarningMessage("Only people can be exported, not businesses or real estate.", "Invalid Request Warning");
					}
					break;
				case EListControlTypes.Tree:
					if(this.SelectedCompItem != null)
					{
						if (this.SelectedCompItems.Count > 1)
						{
							_DialogService.ShowWarningMessage("Only one item can be exported at a time.", "Selection Warning");
							break;
						}
						else if (SelectedCompItem.GetType() == typeof(DocListItemModel))
							Messenger.Default.Send<ExportRecordRequestMessage>(new ExportRecordRequestMessage() { RecordClass = EOverlayScreenType.Document, RecordID = this.SelectedCompItem.ID, RecordType = ((DocListItemModel)this.SelectedCompItem).TEMPLATECODE, LastExport = ((DocListItemModel)this.SelectedCompItem).ExportDate, LastUpdate = ((DocListItemModel)this.SelectedCompItem).UPDATEDDATE });
						else if (SelectedCompItem.GetType() == typeof(SubjListItemModel))
						{
							// Tree subjects are exported with the generic ID, while grid subjects
							// use SUBJECTID.
							if(((SubjListItemModel)this.SelectedCompItem).SUBJECTTYPE == (long)ESubjectType.Standard)
								Messenger.Default.Send<ExportRecordRequestMessage>(new ExportRecordRequestMessage() { RecordClass = EOverlayScreenType.Subject, RecordID = this.SelectedCompItem.ID, RecordType = ((SubjListItemModel)this.SelectedCompItem).SUBJECTTYPE, LastExport = ((SubjListItemModel)this.SelectedCompItem).ExportDate, LastUpdate = ((SubjListItemModel)this.SelectedCompItem).UPDATEDDATE });
							else
								_DialogService.ShowWarningMessage("Only people can be exported, not businesses or real estate.", "Invalid Request Warning");
						}
					}
					break;
			}
		}

		/// <summary>
		/// Maps the selected group to a record type. A group matching none of the constants sends a
		/// null RecordType. _SelectedTreeItem must be set, which CanExecuteNewItem checks before
		/// the command can run.
		/// </summary>
		protected override void AddNewItem()
		{
			int? recordType = null;
			long selectionID = this._SelectedTreeItem.ItemID;

			if (selectionID == Constants.BUSINESSES_GROUP)
				recordType = (int)ESubjectType.Business;
			else if (selectionID == Constants.BUILDINGS_GROUP)
				recordType = (int)ESubjectType.Building;
			else if (selectionID == Constants.SHIPS_GROUP)
				recordType = (int)ESubjectType.CensusTask;
			else if (selectionID == Constants.ARTIFACTS_GROUP)
				recordType = (int)ESubjectType.SurveyTask;
			else if (selectionID == Constants.PEOPLE_GROUP)
				recordType = (int)ESubjectType.Standard;

		  Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage() { RecordClass = EOverlayScreenType.Subject, RecordID = null, RecordType = recordType, IsNewItem = true });
		}

		/// <summary>
		/// Sends an edit request for the single current item. Tree documents go to the document
		/// editor with their TEMPLATECODE, and subjects go to the subject editor.
		/// </summary>
		protected override void EditExistingItem()
		{
			switch (_CurrentListType)
			{
				case EListControlTypes.Grid:
					if (this.SelectedGridItem != null)
						Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage() { RecordClass = EOverlayScreenType.Subject, RecordID = this.SelectedGridItem.SUBJECTID, RecordType = this.SelectedGridItem.SUBJECTTYPE, IsNewItem = false });
					break;
				case EListControlTypes.Tree:
					if(this.SelectedCompItem != null)
					{
						if (SelectedCompItem.GetType() == typeof(DocListItemModel))
						{
							// Send message to MainViewModel to switch to the doc type edit view and open up the item for edit
							Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage() { RecordClass = EOverlayScreenType.Document, RecordID = this.SelectedCompItem.ID, RecordType = ((DocListItemModel)this.SelectedCompItem).TEMPLATECODE, IsNewItem = false });
						}
						else if(SelectedCompItem.GetType() == typeof(SubjListItemModel))
						{
							// Subject Item
							Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage() { RecordClass = EOverlayScreenType.Subject, RecordID = this.SelectedCompItem.ID, RecordType = ((SubjListItemModel)this.SelectedCompItem).SUBJECTTYPE, IsNewItem = false });
						}
					}
					break;
			}
		}

		/// <summary>
		/// Called for one item at a time, with totalCount as the number being deleted. Both list
		/// types accept only SubjListItemModel; `as` yields null for anything else, so documents
		/// return without effect. A subject linked to documents needs confirmation first. With
		/// several items, the checkbox dialog uses the base field msgCheckBoxData, which the base
		/// class can use to reuse one answer for later items.
		/// </summary>
		protected override void DeleteItem(object item, int totalCount)
		{
			if(item == null)
				return;

			// Note: the selected item is simply of type object, thus must convert it!
			//       Since the items are variable by view (template) type, check incoming items here
			SubjListItemModel subj = null;
			switch(_CurrentListType)
			{
				case EListControlTypes.Grid:
					subj = item as SubjListItemModel;
					break;
				case EListControlTypes.Tree:
					subj = item as SubjListItemModel;
					break;
			}

			if (subj == null)
				return;

			// First, check document links -- do not allow delete if links exist
			bool canDelete = true;
			List <DocListItemModel> dlList = _DataService.GetDocumentLinksBySubject((BaseListItemModel)subj);
			if (dlList.Count > 0)
			{
				canDelete = false;
				// Example: 3 linked documents give "This subject is linked to 3 document(s)."
				// followed by two more lines.
				string msg = string.Format("This subject is linked to {0} document(s).", dlList.Count.ToString());
				msg += Environment.NewLine + "Deleting this subject will delete these links.";
				msg += Environment.NewLine + "Continue to delete this subject?";

				if (totalCount > 1)
				{
					msgCheckBoxData.CheckBoxText = "Use same answer for all other remaining subjects";
					if (_DialogService.ShowYesNoChkBoxMessage(msg, "Warning Message", msgCheckBoxData))
						canDelete = true;
				}
				else
				{
					// For a single delete, the default button is No, so pressing Enter keeps the
					// subject.
					if (_DialogService.ShowYesNoMessage(msg, "Warning Message", MessageBoxButtonDefault.No))
						canDelete = true;
				}
			}

			if (canDelete)
			{
				// The full name is built from the four name parts and the subject type, then
				// passed with the ID to DeleteSubject.
				string striName1 = _DataService.BuildFullName(subj.Name1, subj.Name2, subj.Name3, subj.Name4, (ESubjectType)subj.SUBJECTTYPE);
				_DataService.DeleteSubject(subj.SUBJECTID, striName1);
			}
		}

		/// <summary>
		/// Finds the index in _OptionItemList of the configured default subject search. Two config
		/// values are turned into the "&lt;advanced 1&gt;" and "&lt;advanced 2&gt;" mapping names
		/// that AddCustomSearchOptions registers. Every other value is matched directly against
		/// MappingName, ignoring case. Example: SURNAME_GIVENNAME finds an entry only when the
		/// people group options were added; otherwise DefaultOptionID falls back to 0.
		/// </summary>
		protected override void SetupDefaultOptionID()
		{
			string option = _ConfigService.GetOptions().SubjectSearchDefault.ToString().ToUpper();
			if(String.Compare(option, "SURNAME_GIVENNAME", true) == 0)
				option = "<advanced 1>";
			else if (String.Compare(option, "OTHERSURNAME_GIVENNAME", true) == 0)
				option = "<advanced 2>";
			// Search for the option in the options list
			if (_OptionItemList != null && _OptionItemList.Count > 0)
			{
				for (int i = 0; i < _OptionItemList.Count; i++)
				{
					if (String.Compare(_OptionItemList[i].MappingName, option, StringComparison.OrdinalIgnoreCase) == 0)
					{
						DefaultOptionID = i;
						return;
					}
				}
			}
			DefaultOptionID = 0;	// Could not find a match
		}
		
		/// <summary>
		/// Returns true if every search option matches a header of the current grid column set.
		/// </summary>
		/// <returns></returns>
		protected override bool SearchOptionListValid()
		{
			// Subject lists need to handle differences in full name display between service file and user's file separately, since
			// the user's file item list has been updated to show parts of the full name for individual columns. There are options
			// to search by Surname, Given Name and Other Surname, Given Name which are exclusive to the service file columns
			List<string> invalidHdrs = new List<string>();
			// Standard subjects accept two extra headers, because AddCustomSearchOptions adds
			// those options without matching columns. RefreshDataList sets Standard for the same
			// people group that AddCustomSearchOptions checks.
			if(_SubjectType == ESubjectType.Standard)
			{
				invalidHdrs.Add("Surname, Given Name");
				invalidHdrs.Add("Other Surname, Given Name");
			}

			foreach (MainGridColumnSettings col in _GridColSettings)
			{
				string striHeaderText = col.HeaderText;
				// Only the text before the first "|" is compared. Example: "Name|Extra" becomes
				// "Name"; a header without "|" is used whole.
				var hdrSplit = striHeaderText.IndexOf("|");
				if (hdrSplit > -1)
				{
					striHeaderText = col.HeaderText.Substring(0, hdrSplit);
				}
				invalidHdrs.Add(striHeaderText);
			}

			bool valid = true;
			foreach (IndexedStringItem so in _SearchOptionsList)
			{
				// Separators are skipped. One unmatched option makes the whole list invalid, and
				// an empty options list counts as valid.
				if (!so.IsSeparator && !invalidHdrs.Contains(so.Value))
					valid = false;
			}

			return valid;
		}

		/// <summary>
		/// Adds the two name search options only for the people group. Each new ID is the list
		/// count before the add, so the IDs continue the existing numbering. The mapping names
		/// match those used in SetupDefaultOptionID.
		/// </summary>
		protected override void AddCustomSearchOptions()
		{
			if(this.SelectedTreeItem.ItemID == Constants.PEOPLE_GROUP)
			{
				// Setup the search options for subjects that are only allowed when this tree item is selected
				string searchOption = "Surname, Given Name";
				this._SearchOptionsList.Add(new IndexedStringItem() { ID = this._SearchOptionsList.Count, Value = searchOption });
				this._OptionItemList.Add(new OptionListItem()
				{
					Header = searchOption,
					MappingName = "<advanced 1>",
					ConditionType = EToolPanelConditionTypes.String,
					DefaultCondition = 0
				});

				searchOption = "Other Surname, Given Name";
				this._SearchOptionsList.Add(new IndexedStringItem() { ID = this._SearchOptionsList.Count, Value = searchOption });
				this._OptionItemList.Add(new OptionListItem()
				{
					Header = searchOption,
					MappingName = "<advanced 2>",
					ConditionType = EToolPanelConditionTypes.String,
					DefaultCondition = 0
				});
			}
		}

		/// <summary>
		/// Linear search by SUBJECTID that returns -1 when absent. The argument is cast to
		/// SubjListItemModel.
		/// </summary>
		public override int GetListIndex(object o)
		{
			for (int i = 0; i < GridItemsSet.Count; i++)
			{
				if (GridItemsSet[i].SUBJECTID == ((SubjListItemModel)o).SUBJECTID)
					return i;
			}
			return -1;
		}

		/// <summary>
		/// Returns -1 for null, otherwise the SUBJECTID of the subject.
		/// </summary>
		protected override long GetIDNumber(object o)
		{
			if (o == null)
				return -1;

			return (o as SubjListItemModel).SUBJECTID;
		}

		/// <summary>
		/// Builds the default composite-view columns, which depend on the selected group. Column
		/// 2's header differs for people, for businesses or buildings, and for everything else.
		/// Column 3 reads Time Span for businesses and buildings and Vital Dates otherwise. Export
		/// Date is added only for people. Hidden columns use PositionIndex -1, and the user-field
		/// headers come from the config options.
		/// </summary>
		protected override MainGridSettings GetDefaultCompositeColumnSettings()
		{
			List<MainGridColumnSettings> gridCols = new List<MainGridColumnSettings>();
			List<GridSortSettings> sortList = new List<GridSortSettings>();

			MainGridSettings mgs = new MainGridSettings() { Columns = gridCols, SortDescriptions = sortList };

			long selectionID = this._SelectedTreeItem.ItemID;
			gridCols.Add(new MainGridColumnSettings() { HeaderText = "Subject ID" + Environment.NewLine + "(Personal File #)", FieldName = "COLUMN0", Width = 115, TextAlignment = TextAlignment.Left, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, ColumnID = 0, PositionIndex = 0, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default });
			gridCols.Add(new MainGridColumnSettings() { HeaderText = "Subject Name" + Environment.NewLine + "(Year & Event/Record Type)", FieldName = "COLUMN1", Width = 215, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Year, Visible = true, ColumnID = 1, PositionIndex = 1, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default });
			if (selectionID == Constants.PEOPLE_GROUP)
				gridCols.Add(new MainGridColumnSettings() { HeaderText = "Other Surnames" + Environment.NewLine + "(Names Appearing, Role/Relation)", FieldName = "COLUMN2", Width = 250, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true, ColumnID = 2, PositionIndex = 2, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default });
			else if(selectionID == Constants.BUSINESSES_GROUP || selectionID == Constants.BUILDINGS_GROUP)
				gridCols.Add(new MainGridColumnSettings() { HeaderText = "Owner" + Environment.NewLine + "(Names Appearing, Role/Relation)", FieldName = "COLUMN2", Width = 250, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true, ColumnID = 2, PositionIndex = 2, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default });
			else
				gridCols.Add(new MainGridColumnSettings() { HeaderText = "Other Surnames/Owner" + Environment.NewLine + "(Names Appearing, Role/Relation)", FieldName = "COLUMN2", Width = 250, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true, ColumnID = 2, PositionIndex = 2, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default });
			if (selectionID == Constants.BUSINESSES_GROUP || selectionID == Constants.BUILDINGS_GROUP)
				gridCols.Add(new MainGridColumnSettings() { HeaderText = "Time Span" + Environment.NewLine + "(Location/Description)", FieldName = "COLUMN3", Width = 300, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.Numeric, SortComparerType = (int)ESortComparerType.DateTime, Visible = true, ColumnID = 3, PositionIndex = 3, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default });
			else
				gridCols.Add(new MainGridColumnSettings() { HeaderText = "Vital Dates" + Environment.NewLine + "(Location/Description)", FieldName = "COLUMN3", Width = 300, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.Numeric, SortComparerType = (int)ESortComparerType.DateTime, Visible = true, ColumnID = 3, PositionIndex = 3, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default });

			gridCols.Add(new MainGridColumnSettings() { HeaderText = "Description", FieldName = "DESCRIPTION", Width = 130, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = false, ColumnID = 4, PositionIndex = -1, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default });
			gridCols.Add(new MainGridColumnSettings() { HeaderText = "Remarks", FieldName = "REMARKS", Width = 130, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = false, ColumnID = 5, PositionIndex = -1, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default });
			gridCols.Add(new MainGridColumnSettings() { HeaderText = "Filename", HeaderToolTip = "Name of file attached to Information Records", FieldName = "FILENAME", Width = 150, TextAlignment = TextAlignment.Left, TextTrimming= TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = false, ColumnID = 6, PositionIndex = -1, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default });
			// Alternate ID and the two user fields all use PositionIndex 4 and are visible by
			// default.
			gridCols.Add(new MainGridColumnSettings() { HeaderText = "Alternate ID", FieldName = "ALTERNATEID", Width = 130, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true, ColumnID = 7, PositionIndex = 4, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left });
			gridCols.Add(new MainGridColumnSettings() { HeaderText = _ConfigService.GetOptions().UserField1Header, FieldName = "ALTFIELD1", Width = 130, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true, ColumnID = 8, PositionIndex = 4, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left });
			gridCols.Add(new MainGridColumnSettings() { HeaderText = _ConfigService.GetOptions().UserField2Header, FieldName = "ALTFIELD2", Width = 130, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true, ColumnID = 9, PositionIndex = 4, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left });
			gridCols.Add(new MainGridColumnSettings() { HeaderText = "External ID (RIN)", FieldName = "RIN", Width = 135, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.NumericTextID, Visible = false, ColumnID = 10, PositionIndex = -1, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left });
			gridCols.Add(new MainGridColumnSettings() { HeaderText = "User ID/ Reference", FieldName = "USERID", Width = 135, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.NumericTextID, Visible = false, ColumnID = 11, PositionIndex = -1, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left });
			gridCols.Add(new MainGridColumnSettings() { HeaderText = "Ancestral File No.", FieldName = "AFN", Width = 125, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = false, ColumnID = 12, PositionIndex = -1, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left });
			gridCols.Add(new MainGridColumnSettings() { HeaderText = "FamilySearch Family Tree ID", FieldName = "FSFT", Width = 130, TextAlignment = TextAlignment.Left, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, ColumnID = 13, PositionIndex = -1, Visible = false, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left });
			gridCols.Add(new MainGridColumnSettings() { HeaderText = "User Rating", FieldName = "USERRATING", Width = 100, TextAlignment = TextAlignment.Center, ToolPanelConditionType = (int)EToolPanelConditionTypes.Numeric, SortComparerType = (int)ESortComparerType.Normal, Visible = false, ColumnID = 14, PositionIndex = -1, CtrlType = EInfoControlType.RatingStars, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left });
			gridCols.Add(new MainGridColumnSettings() { HeaderText = "Date Updated", FieldName = "UpdatedDateStr", Width = 120, TextAlignment = TextAlignment.Left, ToolPanelConditionType = (int)EToolPanelConditionTypes.Numeric, SortComparerType = (int)ESortComparerType.DateTime, Visible = false, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, ColumnID = 15, PositionIndex = -1, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default });
			if (selectionID == Constants.PEOPLE_GROUP)
				gridCols.Add(new MainGridColumnSettings() { HeaderText = "Export Date", FieldName = "ExportDateStr", Width = 120, TextAlignment = TextAlignment.Left, ToolPanelConditionType = (int)EToolPanelConditionTypes.Numeric, SortComparerType = (int)ESortComparerType.DateTime, Visible = false, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, ColumnID = 16, PositionIndex = -1, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default });

			return mgs;
		}
	}
}
