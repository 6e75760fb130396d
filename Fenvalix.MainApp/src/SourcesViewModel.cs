/*
 * Runs the sources list screen. It loads source rows from the data service into a grid view and a
 * composite (tree) view. It turns the user's selection into DevExpress messenger messages for
 * editing, copying, exporting, reporting and media viewing. Most actions branch on
 * _CurrentListType: grid mode reads SelectedGridItem(s), and tree mode reads SelectedCompItem(s),
 * which may also hold document or subject rows. Merging and bulk repository edits open modal
 * windows owned by the main window, write their changes and reload the list through
 * RefreshDataList. SetContextMenuItems expects SetupSupportedViews to have put the grid at index 0
 * and the composite view at index 1.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.ReportService;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
	/// <summary>
	/// Source-specific screen built on NavigatedViewModel with SourceListItemModel as its row type;
	/// it fills in the overrides for merging, reporting, exporting, editing, deleting and default
	/// column layout.
	/// </summary>
	public class SourcesViewModel : NavigatedViewModel<SourceListItemModel>, INavigatedViewModel
	{
		# region Public Properties

		/// <summary>
		/// Filled in the constructor; SetContextMenuItems reads the property when it builds the
		/// "Copy to New Source" entry.
		/// </summary>
		private DelegateCommand _newSourceCopyCommand;
		public DelegateCommand NewSourceCopyCommand
		{
			get
			{
				return _newSourceCopyCommand;
			}

			set
			{
				_newSourceCopyCommand = value;
			}
		}

		# endregion

		# region Constructor and Overrides

		/// <summary>
		/// Passes every service to the base unchanged, then marks the screen as the sources screen
		/// and creates the copy command, whose enabled state comes from CanExecNewSrcCopyCmd.
		/// </summary>
		public SourcesViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService, IReportService reportService)
			: base(dataService, dialogService, configService, mediaService, reportService)
		{
			// NavClass is ncSource from here on; MergeItems and the bulk editor receive it, and
			// MergeItems2 compares against it when choosing which refresh texts to broadcast.
			_ThisViewDataType = EClzScreenTypes.Sources;
			NavClass = ENavigation_Class.ncSource;
			NavTreeTitle = "Source Types";
			_newSourceCopyCommand = new DelegateCommand(ExecutesNewSrcCopyCommand, CanExecNewSrcCopyCmd);
		}

		public override void InvalidateCommands()
		{
			base.InvalidateCommands();
		}

		/// <summary>
		/// Merges the selected source rows: collects their SOURCEIDs and passes them to the merge
		/// wizard with the sources navigation class. When the wizard reports a surviving record
		/// (RecordID &gt; 0), the method selects that record and, if the wizard asks for it, opens
		/// it in the editor. Each item is cast to SourceListItemModel.
		/// </summary>
		protected override void MergeItems(ObservableCollection<object> items)
		{
			List<long> mergeItems = new List<long>();

			foreach (object o in items)
			{
				mergeItems.Add(((SourceListItemModel)o).SOURCEID);
			}

			MergeWizardView mwView = new MergeWizardView();
			mwView.Owner = System.Windows.Application.Current.MainWindow;

			// When Setup returns false, the dialog, selection and refresh steps are all skipped;
			// the window is still closed at the end.
			if (mwView.Setup(mergeItems, NavClass))
			{
				mwView.ShowDialog();

				if (mwView.RecordID > 0)
				{
					// The surviving record is looked up only when nothing is selected; an existing
					// selection is kept, and its template code goes into the edit request.
					switch (_CurrentListType)
					{
						case EListControlTypes.Grid:
							if (SelectedGridItem == null)
							{
								foreach (SourceListItemModel src in GridItemsSet)
								{
									if (src.SOURCEID == mwView.RecordID)
									{
										SelectedGridItem = src;
										break;
									}
								}
							}

							if (SelectedGridItem != null)
							{
								if (mwView.DisplayRecord)
								{
									Messenger.Default.Send(new EditRecordRequestMessage()
									{
										RecordClass = EOverlayScreenType.Source,
										RecordID = mwView.RecordID,
										RecordType = SelectedGridItem.SOURCETEMPLATECODE,
										IsNewItem = false
									});
								}
							}
							break;
						case EListControlTypes.Tree:
							if (SelectedCompItem == null)
							{
								// Tree mode searches the same GridItemsSet; GetType() compares the
								// exact runtime type, so rows of types derived from
								// SourceListItemModel are passed over.
								foreach (SourceListItemModel src in GridItemsSet)
								{
									if (src.GetType() == typeof(SourceListItemModel))
									{
										if (src.SOURCEID == mwView.RecordID)
										{
											SelectedCompItem = src;
											break;
										}
									}
								}
							}

							// The edit request is sent only when the selection is a plain source
							// row, because its template code is read through a cast to
							// SourceListItemModel.
							if ((SelectedCompItem != null) && (SelectedCompItem.GetType() == typeof(SourceListItemModel)))
							{
								if (mwView.DisplayRecord)
								{
									Messenger.Default.Send(new EditRecordRequestMessage()
									{
										RecordClass = EOverlayScreenType.Source,
										RecordID = mwView.RecordID,
										RecordType = ((SourceListItemModel)SelectedCompItem).SOURCETEMPLATECODE,
										IsNewItem = false
									});
								}
							}
							break;
					}
				}
				// Runs whenever Setup succeeded, even if the wizard returned no record. MsgMonitor
				// in this class answers this text with RefreshDisplay(false), and RefreshDataList
				// then reloads this screen's data.
				Messenger.Default.Send("REFRESH THE SOURCES LIST");
				RefreshDataList();
			}
			// Cleanup runs whether or not Setup succeeded.
			mwView.Owner = null;
			mwView.Close();
			mwView = null;
		}

		/// <summary>
		/// Merge path for mixed composite selections, which may hold documents, subjects, sources
		/// or repositories. The runtime type of SelectedCompItems[0] is tested on every pass, so it
		/// decides how every item is cast, which ID and template code are taken, and which
		/// navigation class the wizard gets. All items are therefore expected to share that type.
		/// </summary>
		protected override void MergeItems2(ObservableCollection<object> items)
		{
			List<long> mergeItems = new List<long>();
			// Ends up holding the template code of the last item in the loop; repository items
			// leave it null.
			long? templateID = null;
			// ncHome stands for "no known type". If it survives the loop (an empty list or an
			// unrecognised first item), the method returns before any window is created.
			ENavigation_Class navClass = ENavigation_Class.ncHome;

			foreach (object o in items)
			{
				if (SelectedCompItems[0].GetType() == typeof(DocListItemModel))
				{
					templateID = ((DocListItemModel)o).TEMPLATECODE;
					mergeItems.Add(((DocListItemModel)o).DOCUMENTID);
					navClass = ENavigation_Class.ncDocument;
				}
				else if (SelectedCompItems[0].GetType() == typeof(SubjListItemModel))
				{
					templateID = ((SubjListItemModel)o).SUBJECTTYPE;
					mergeItems.Add(((SubjListItemModel)o).SUBJECTID);
					navClass = ENavigation_Class.ncSubject;
				}
				else if (SelectedCompItems[0].GetType() == typeof(SourceListItemModel))
				{
					templateID = ((SourceListItemModel)o).SOURCETEMPLATECODE;
					mergeItems.Add(((SourceListItemModel)o).SOURCEID);
					navClass = ENavigation_Class.ncSource;
				}
				else if (SelectedCompItems[0].GetType() == typeof(ReposListItemModel))
				{
					// Repository items add only their IDs. The switch after the wizard has no
					// repository case, so for them only the reload and broadcast steps run.
					mergeItems.Add(((ReposListItemModel)o).REPOSITORYID);
					navClass = ENavigation_Class.ncRepository;
				}
			}

			if (navClass == ENavigation_Class.ncHome)
			{
				return;
			}

			MergeWizardView mwView = new MergeWizardView();
			mwView.Owner = System.Windows.Application.Current.MainWindow;

			if (mwView.Setup(mergeItems, navClass))
			{
				mwView.ShowDialog();

				if (mwView.RecordID > 0)
				{
					switch (navClass)
					{
						// For documents and subjects the grid selection is cleared, and the edit
						// request carries the template code kept from the loop.
						case ENavigation_Class.ncDocument:
							SelectedGridItem = null;

							if (mwView.DisplayRecord)
							{
								Messenger.Default.Send(new EditRecordRequestMessage()
								{
									RecordClass = EOverlayScreenType.Document,
									RecordID = mwView.RecordID,
									RecordType = templateID,
									IsNewItem = false
								});
							}
							break;
						case ENavigation_Class.ncSubject:
							SelectedGridItem = null;

							if (mwView.DisplayRecord)
							{
								Messenger.Default.Send(new EditRecordRequestMessage()
								{
									RecordClass = EOverlayScreenType.Subject,
									RecordID = mwView.RecordID,
									RecordType = templateID,
									IsNewItem = false
								});
							}
							break;
						case ENavigation_Class.ncSource:
							// Unlike MergeItems, the survivor is searched for even when a row is
							// already selected. If no row matches, the earlier selection stays and
							// its template code is used.
							foreach (SourceListItemModel src in GridItemsSet)
							{
								if (src.SOURCEID == mwView.RecordID)
								{
									SelectedGridItem = src;
									break;
								}
							}

							if (SelectedGridItem != null)
							{
								if (mwView.DisplayRecord)
								{
									Messenger.Default.Send(new EditRecordRequestMessage()
									{
										RecordClass = EOverlayScreenType.Source,
										RecordID = mwView.RecordID,
										RecordType = SelectedGridItem.SOURCETEMPLATECODE,
										IsNewItem = false
									});
								}
							}
							break;
					}
					// Reloading and broadcasting happen only when the wizard returned a record,
					// unlike MergeItems, which refreshes after any successful Setup.
					RefreshDataList();

					// The second operand tests this screen's NavClass, which the constructor sets
					// to ncSource. The sources refresh is therefore sent whatever type was merged,
					// while the documents or subjects refresh is sent only when that type was
					// merged.
					if ((navClass == ENavigation_Class.ncDocument) || (NavClass == ENavigation_Class.ncDocument))
					{
						Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
					}
					if ((navClass == ENavigation_Class.ncSubject) || (NavClass == ENavigation_Class.ncSubject))
					{
						Messenger.Default.Send("REFRESH THE SUBJECTS LIST");
					}
					if ((navClass == ENavigation_Class.ncSource) || (NavClass == ENavigation_Class.ncSource))
					{
						Messenger.Default.Send("REFRESH THE SOURCES LIST");
					}
				}
			}
			// Here the window is closed before Owner is cleared, and this cleanup also runs when
			// Setup fails.
			mwView.Close();

			mwView.Owner = null;
			mwView = null;
		}

		/// <summary>
		/// Collects BaseListItemModel.ID from each selected row and requests a special report
		/// limited to those IDs, passing the current filter state. The method returns without a
		/// message when the active mode's selection list is null; an empty but non-null list still
		/// sends a message, with an empty array.
		/// </summary>
		protected override void RunReportItem()
		{
			List<long> selections = new List<long>();

			switch (_CurrentListType)
			{
				case EListControlTypes.Grid:
					// Grid mode always uses the source report group.
					if (SelectedGridItems == null)
					{
						return;
					}

					foreach (object o in SelectedGridItems)
					{
						selections.Add(((BaseListItemModel)o).ID);
					}

					Messenger.Default.Send(new RunReportMessage
					{
						ForceAllRecords = false,
						RecordSelections = selections.ToArray(),
						ReportID = null,
						EnableSelections = true,
						ReportType = EReportTypes.Special,
						ReportTemplateGroup = Constants.SOURCE_REPORTS_GROUP,
						ApplyFilter = _FilterActive
					});
					break;
				case EListControlTypes.Tree:
					if (SelectedCompItems == null)
					{
						return;
					}

					// The report group follows the model type of the first selected item,
					// converted to EListModelType through int. For example, a first item of type
					// Ancestor selects SOURCE_REPORTS_GROUP.
					EListModelType mgType = (EListModelType)(int)((BaseListItemModel)SelectedCompItems[0]).ModelType;

					long templateGroup = 0;

					switch (mgType)
					{
						case EListModelType.Personfile:
							templateGroup = Constants.REPOS_REPORTS_GROUP;
							break;
						case EListModelType.Ancestor:
							templateGroup = Constants.SOURCE_REPORTS_GROUP;
							break;
						case EListModelType.document:
							templateGroup = Constants.INFOREC_REPORTS_GROUP;
							break;
						case EListModelType.Media:
							templateGroup = Constants.SUBJECT_REPORTS_GROUP;
							break;
						case EListModelType.Places:
							templateGroup = Constants.PROJECT_REPORTS_GROUP;
							break;
						case EListModelType.researchobj:
							templateGroup = Constants.OBJECTIVE_REPORTS_GROUP;
							break;
						case EListModelType.task:
							templateGroup = Constants.TASK_REPORTS_GROUP;
							break;
						// People, Information and any type not listed leave templateGroup at 0.
						case EListModelType.People:
							break;
						case EListModelType.Information:
							break;
					}

					foreach (object o in SelectedCompItems)
					{
						selections.Add(((BaseListItemModel)o).ID);
					}

					Messenger.Default.Send(new RunReportMessage
					{
						ForceAllRecords = false,
						RecordSelections = selections.ToArray(),
						ReportID = null,
						EnableSelections = true,
						ReportType = EReportTypes.Special,
						ReportTemplateGroup = templateGroup,
						ApplyFilter = _FilterActive
					});
					break;
			}
		}

		/// <summary>
		/// Works out which record to show and its data record type from the selection, and calls
		/// the base viewer only for a positive ID. With no selection, or a tree row of another
		/// type, _currentRecord stays 0 and nothing opens.
		/// </summary>
		protected override void OpenMediaViewer()
		{
			_currentRecord = 0;

			switch (_CurrentListType)
			{
				case EListControlTypes.Grid:
					if (SelectedGridItem != null)
					{
						_currentRecord = SelectedGridItem.SOURCEID;
						_CurrentsDataRecordType = EDataRecordTypes.Source;
					}
					break;
				case EListControlTypes.Tree:
					if (SelectedCompItem != null)
					{
						if (SelectedCompItem.GetType() == typeof(SourceListItemModel))
						{
							_currentRecord = ((SourceListItemModel)SelectedCompItem).SOURCEID;
							_CurrentsDataRecordType = EDataRecordTypes.Source;
						}
						else if (SelectedCompItem.GetType() == typeof(DocListItemModel))
						{
							// Document and subject rows go through the shared ID property and are
							// tagged InfoRecord and Subject respectively.
							_currentRecord = SelectedCompItem.ID;
							_CurrentsDataRecordType = EDataRecordTypes.InfoRecord;
						}
						else if (SelectedCompItem.GetType() == typeof(SubjListItemModel))
						{
							_currentRecord = SelectedCompItem.ID;
							_CurrentsDataRecordType = EDataRecordTypes.Subject;
						}
					}
					break;
			}

			if (_currentRecord > 0)
			{
				base.OpenMediaViewer();
			}
		}

		/// <summary>
		/// Broadcasts the filter state, tagged with the source report group and 0 as the special
		/// template group.
		/// </summary>
		protected override void SendFilterActivityMessage(bool filterActive)
		{
			Messenger.Default.Send(new FilterActivityMessage()
			{
				FilterActive = filterActive,
				ReportTemplateGroupCode = Constants.SOURCE_REPORTS_GROUP,
				SpecialTemplateGroup = 0
			});
		}

		/// <summary>
		/// Finds the index of the search option whose MappingName matches the configured default
		/// for source searches, ignoring case. For example, a setting of "sourcename" becomes
		/// "SOURCENAME" after ToUpper, is renamed to "SOURCELABEL", and then picks the option
		/// mapped to SOURCELABEL. With no list, an empty list or no match, option 0 is used.
		/// </summary>
		protected override void SetupDefaultOptionID()
		{
			string optionSearchDef = _ConfigService.GetOptions().SourceSearchDefault.ToString().ToUpper();

			if (string.Compare(optionSearchDef, "SOURCENAME", true) == 0)
			{
				optionSearchDef = "SOURCELABEL";
			}

			if ((_OptionItemList != null) && (_OptionItemList.Count > 0))
			{
				for (int i = 0; i < _OptionItemList.Count; i++)
				{
					if (string.Compare(_OptionItemList[i].MappingName, optionSearchDef, StringComparison.OrdinalIgnoreCase) == 0)
					{
						DefaultOptionID = i;
						return;
					}
				}
			}

			DefaultOptionID = 0;
		}

		/// <summary>
		/// Expects SupportedViews to be in the order set by SetupSupportedViews, because slot 0 is
		/// cast to MainGridView and slot 1 to CompositeView. Each view control gets its own short
		/// menu from GetCtrlContextMenuItems, while ContextMenuItems holds the full command list
		/// with key gestures.
		/// </summary>
		protected override void SetContextMenuItems()
		{
			if (SupportedViews.Count > 0)
			{
				((MainGridView)SupportedViews[0].View).ContextMenu = GetCtrlContextMenuItems();

				ContextMenuItems = new List<ContextMenuItem>();
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Edit Item", Command = EditItemCommand, Gesture = "Ctrl+E", GestureKey = Key.E, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Bulk Edit Item(s)...", Command = BulkEditCommand, Gesture = "Ctrl+B", GestureKey = Key.B, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Copy to New Source", Command = NewSourceCopyCommand, Gesture = "Ctrl+C", GestureKey = Key.C, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Delete Item(s)", Command = DeleteItemCommand, Gesture = "Delete", GestureKey = Key.Delete, GestureModifiers = ModifierKeys.None, IsSeparator = false, IsCheckable = false });
				// Entries with IsSeparator set and no command act as dividers between groups of
				// commands.
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "", Command = null, IsSeparator = true, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Export Item to Genealogy Programs", Command = ExportItemCommand, Gesture = "Ctrl+X", GestureKey = Key.X, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Generate Report", Command = RunReportCommand, Gesture = "Ctrl+R", GestureKey = Key.R, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Export All Items to Excel", Command = RunAllExcelCommand, Gesture = "Ctrl+A", GestureKey = Key.A, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Export Selected Item(s) to Excel", Command = RunSelectedExcelCommand, Gesture = "Ctrl+S", GestureKey = Key.S, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem { Caption = "", Command = null, IsSeparator = true });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Merge Item(s)", Command = MergeItemsCommand, Gesture = "Ctrl+M", GestureKey = Key.M, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "", Command = null, IsSeparator = true, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "View all linked media", AltCaption = "Collect and view all linked media", Command = OpenMediaViewCommand, IsSeparator = false, IsCheckable = false, Gesture = "Ctrl+K", GestureKey = Key.K, GestureModifiers = ModifierKeys.Control });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Open Media Explorer", AltCaption = "Open Media Explorer", Command = MediaUseViewerCommand, IsSeparator = false, IsCheckable = false, Gesture = "Ctrl+U", GestureKey = Key.U, GestureModifiers = ModifierKeys.Control });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "", Command = null, IsSeparator = true, IsCheckable = false });
				// These two entries are checkable, take their captions from fields, and name
				// through CheckProperty the view-model property that holds their check state.
				ContextMenuItems.Add(new ContextMenuItem() { Caption = _toolBarCaption, AltCaption = _toolBarAltCaption, Command = ShowToolbarCommand, IsSeparator = false, IsCheckable = true, CheckProperty = "ShowToolBar" });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = _groupByCaption, AltCaption = _groupByAltCaption, Command = ShowGroupByCommand, IsSeparator = false, IsCheckable = true, CheckProperty = "ShowGroupBy" });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Choose Columns to display", Command = ChooseColumnsCommand, Gesture = "Ctrl+L", GestureKey = Key.L, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
				ContextMenuItems.Add(new ContextMenuItem() { Caption = "Apply Best Fit - All columns", Command = BestFitColumnsCommand, Gesture = "Ctrl+F", GestureKey = Key.F, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
			}

			if (SupportedViews.Count > 1)
			{
				((CompositeView)SupportedViews[1].View).ContextMenu = GetCtrlContextMenuItems();
			}
		}

		/// <summary>
		/// Builds a new WPF ContextMenu on each call, so the grid and composite views never share
		/// one menu instance. It offers only the media explorer and the two column commands.
		/// </summary>
		public System.Windows.Controls.ContextMenu GetCtrlContextMenuItems()
		{
			System.Windows.Controls.ContextMenu localMenu = new System.Windows.Controls.ContextMenu
			{
				Items =
				{
					new System.Windows.Controls.MenuItem
					{
						Header = "Open Media Explorer",
						Command = MediaUseViewerCommand
					},
					new System.Windows.Controls.MenuItem
					{
						Header = "Choose Columns to display",
						Command = ChooseColumnsCommand
					},
					new System.Windows.Controls.MenuItem
					{
						Header = "Apply Best Fit - All columns",
						Command = BestFitColumnsCommand
					}
				}
			};

			return localMenu;
		}

		/// <summary>
		/// The order is significant: SetContextMenuItems addresses the grid as SupportedViews[0]
		/// and the composite view as SupportedViews[1].
		/// </summary>
		protected override void SetupSupportedViews()
		{
			SupportedViews.Add(new ViewVM
			{
				View = new MainGridView(),
				ViewDisplay = "SourcesGridView",
				ViewType = typeof(MainGridView),
				ViewModelType = typeof(SourcesViewModel)
			});
			SupportedViews.Add(new ViewVM
			{
				View = new CompositeView(),
				ViewDisplay = "SourcesCompositeView",
				ViewType = typeof(CompositeView),
				ViewModelType = typeof(SourcesViewModel)
			});
		}

		/// <summary>
		/// The base handles the text first. The exact, case-sensitive sources refresh text sent by
		/// the merge methods then triggers RefreshDisplay(false).
		/// </summary>
		protected override void MsgMonitor(string action)
		{
			base.MsgMonitor(action);

			if (action == "REFRESH THE SOURCES LIST")
			{
				RefreshDisplay(false);
			}
		}

		protected override ObservableCollection<SourceListItemModel> GetGridList()
		{
			// Grid rows come from the data service's source list.
			return _DataService.GetSourceGridList();
		}

		/// <summary>
		/// Asks the data service to rebuild its source list for the selected tree item, the list
		/// mode and the current external file, then raises a change notice on GridItemsSet so
		/// bindings read the rebuilt collection. _SelectedTreeItem must be non-null.
		/// </summary>
		protected override void RefreshDataList()
		{
			SetBusyIndicator(true, true, "Loading Data...");
			_DataService.RefreshSourceList(_SelectedTreeItem.ItemID, _CurrentListType, _DataService.GetCurrentExtFileID());

			RaisePropertyChanged("GridItemsSet");

			SetBusyIndicator(false, true, "Loading Data...");
		}
		#endregion

		#region - Implementation of Abstract Methods

		/// <summary>
		/// Sends an export request for a single selected record, including its last export and
		/// update dates. If more than one row is selected, a warning is shown and nothing is sent.
		/// In tree mode source and document rows export directly; subject rows are handled below.
		/// </summary>
		protected override void ExportItem()
		{
			switch (_CurrentListType)
			{
				case EListControlTypes.Grid:
					if (SelectedGridItem != null)
					{
						if (SelectedGridItems.Count > 1)
						{
							_DialogService.ShowWarningMessage("Only one item can be exported at a time.", "Selection Warning");
							return;
						}

						Messenger.Default.Send(new ExportRecordRequestMessage()
						{
							RecordClass = EOverlayScreenType.Source,
							RecordID = SelectedGridItem.SOURCEID,
							RecordType = SelectedGridItem.SOURCETEMPLATECODE,
							LastExport = SelectedGridItem.ExportDate,
							LastUpdate = SelectedGridItem.UPDATEDDATE
						});
					}
					break;
				case EListControlTypes.Tree:
					if (SelectedCompItem != null)
					{
						if (SelectedCompItems.Count > 1)
						{
							_DialogService.ShowWarningMessage("Only one item can be exported at a time.", "Selection Warning");
							return;
						}

						if (SelectedCompItem.GetType() == typeof(SourceListItemModel))
						{
							Messenger.Default.Send(new ExportRecordRequestMessage()
							{
								RecordClass = EOverlayScreenType.Source,
								RecordID = SelectedCompItem.ID,
								RecordType = ((SourceListItemModel)SelectedCompItem).SOURCETEMPLATECODE,
								LastExport = ((SourceListItemModel)SelectedCompItem).ExportDate,
								LastUpdate = ((SourceListItemModel)SelectedCompItem).UPDATEDDATE
							});

						}
						else if (SelectedCompItem.GetType() == typeof(DocListItemModel))
						{
							Messenger.Default.Send(new ExportRecordRequestMessage()
							{
								RecordClass = EOverlayScreenType.Document,
								RecordID = SelectedCompItem.ID,
								RecordType = ((DocListItemModel)SelectedCompItem).TEMPLATECODE,
								LastExport = ((DocListItemModel)SelectedCompItem).ExportDate,
								LastUpdate = ((DocListItemModel)SelectedCompItem).UPDATEDDATE
							});

						}
						else if (SelectedCompItem.GetType() == typeof(SubjListItemModel))
						{
							// Only subject type 1 is exported; any other subject type gets the
							// warning about businesses and real estate.
							if (((SubjListItemModel)SelectedCompItem).SUBJECTTYPE == 1)
							{
								Messenger.Default.Send(new ExportRecordRequestMessage()
								{
									RecordClass = EOverlayScreenType.Subject,
									RecordID = SelectedCompItem.ID,
									RecordType = ((SubjListItemModel)SelectedCompItem).SUBJECTTYPE,
									LastExport = ((SubjListItemModel)SelectedCompItem).ExportDate,
									LastUpdate = ((SubjListItemModel)SelectedCompItem).UPDATEDDATE
								});
							}
							else
							{
								_DialogService.ShowWarningMessage("Only people can be exported, not businesses or real estate.", "Invalid Request Warning");
							}
						}
					}
					break;
			}
		}

		/// <summary>
		/// Enables copying only for a saved source with a positive ID. In grid mode that is the
		/// selected row's SOURCEID; in tree mode it is a selected row whose exact type is
		/// SourceListItemModel. Any other list type returns false.
		/// </summary>
		private bool CanExecNewSrcCopyCmd()
		{
			switch (_CurrentListType)
			{
				case EListControlTypes.Grid:
					if ((SelectedGridItem != null) && (SelectedGridItem.SOURCEID > 0))
					{
						return true;
					}
					break;
				case EListControlTypes.Tree:
					if ((SelectedCompItem != null) && (SelectedCompItem.GetType() == typeof(SourceListItemModel) && (SelectedCompItem.ID > 0)))
					{
						return true;
					}
					break;
			}
			return false;
		}

		/// <summary>
		/// Opens the selected source in the editor as the starting point for a new copy
		/// (IsNewCopy). It reads the selection without null checks, assuming the state that
		/// CanExecNewSrcCopyCmd checks.
		/// </summary>
		private void ExecutesNewSrcCopyCommand()
		{
			switch (_CurrentListType)
			{
				case EListControlTypes.Grid:
					Messenger.Default.Send(new EditRecordRequestMessage()
					{
						RecordClass = EOverlayScreenType.Source,
						RecordID = SelectedGridItem.SOURCEID,
						RecordType = SelectedGridItem.SOURCETEMPLATECODE,
						IsNewCopy = true
					});
					break;
				case EListControlTypes.Tree:
					Messenger.Default.Send(new EditRecordRequestMessage()
					{
						RecordClass = EOverlayScreenType.Source,
						RecordID = SelectedCompItem.ID,
						RecordType = ((SourceListItemModel)SelectedCompItem).SOURCETEMPLATECODE,
						IsNewCopy = true
					});
					break;
			}
		}

		/// <summary>
		/// Opens the editor for a new source with no ID, passing the ItemID of the selected
		/// navigation tree node as its record type.
		/// </summary>
		protected override void AddNewItem()
		{
			Messenger.Default.Send(new EditRecordRequestMessage()
			{
				RecordClass = EOverlayScreenType.Source,
				RecordID = null,
				RecordType = SelectedTreeItem.ItemID,
				IsNewItem = true
			});
		}
		/// <summary>
		/// Opens the selected record in the editor. In tree mode the overlay kind and record type
		/// follow the row's runtime type: source template code, document template code, or subject
		/// type. An empty selection, or a tree row of any other type, sends nothing.
		/// </summary>
		protected override void EditExistingItem()
		{
			switch (_CurrentListType)
			{
				case EListControlTypes.Grid:
					if (SelectedGridItem != null)
					{
						Messenger.Default.Send(new EditRecordRequestMessage()
						{
							RecordClass = EOverlayScreenType.Source,
							RecordID = SelectedGridItem.SOURCEID,
							RecordType = SelectedGridItem.SOURCETEMPLATECODE,
							IsNewItem = false
						});
					}
					break;
				case EListControlTypes.Tree:
					if (SelectedCompItem != null)
					{
						if (SelectedCompItem.GetType() == typeof(SourceListItemModel))
						{
							Messenger.Default.Send(new EditRecordRequestMessage()
							{
								RecordClass = EOverlayScreenType.Source,
								RecordID = SelectedCompItem.ID,
								RecordType = ((SourceListItemModel)SelectedCompItem).SOURCETEMPLATECODE,
								IsNewItem = false
							});

						}
						else if (SelectedCompItem.GetType() == typeof(DocListItemModel))
						{
							Messenger.Default.Send(new EditRecordRequestMessage()
							{
								RecordClass = EOverlayScreenType.Document,
								RecordID = SelectedCompItem.ID,
								RecordType = ((DocListItemModel)SelectedCompItem).TEMPLATECODE,
								IsNewItem = false
							});

						}
						else if (SelectedCompItem.GetType() == typeof(SubjListItemModel))
						{
							Messenger.Default.Send(new EditRecordRequestMessage()
							{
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
		/// <summary>
		/// Assigns one repository to many sources at once. After the editor dialog is accepted,
		/// sources with no repository (ID 0 or less), or already in the chosen one, are updated
		/// directly. Sources in a different repository are listed in a conflicts dialog, and only
		/// the ticked ones are added. For example, choosing repository 7 for sources with
		/// repository IDs 0, 7 and 3 updates the first two at once and asks about the third.
		/// </summary>
		protected override void BulkEditItem(ObservableCollection<Object> items)
		{
			// A null or empty selection returns before any window is created.
			if ((items == null) || (items.Count == 0))
			{
				return;
			}

			BulkEditorView beView = new BulkEditorView(NavClass);
			beView.Owner = System.Windows.Application.Current.MainWindow;

			BulkEditorViewModel vm = (BulkEditorViewModel)beView.DataContext;
			vm.RecordCount = items.Count;

			if (beView.ShowDialog() == true)
			{
				// With no repository chosen, the target becomes ID 0 with an empty name. Every
				// source that already has a repository then lands in the conflicts list and, if
				// ticked, loses it.
				if ((vm.SourceReposSelection == null) && (vm.SourceReposSelection == null))
				{
					vm.SourceReposSelection = new IndexedNameListItem
					{
						ID = 0,
						Name = string.Empty
					};
				}

				ObservableCollection<SourceListItemModel> newItems = new ObservableCollection<SourceListItemModel>();
				ObservableCollection<SourceListItemModel> conflicts = new ObservableCollection<SourceListItemModel>();

				long? repoID = vm.SourceReposSelection.ID;
				string repoName = vm.SourceReposSelection.Name;

				foreach (SourceListItemModel srcItem in items)
				{
					if (srcItem.REPOSITORYID <= 0)
					{
						newItems.Add(srcItem);
					}
					else if (srcItem.REPOSITORYID != repoID)
					{
						conflicts.Add(srcItem);
					}
					else
					{
						newItems.Add(srcItem);
					}
				}

				if (conflicts.Count > 0)
				{
					BulkEditConflictsView beConflicts = new BulkEditConflictsView();

					beConflicts.Owner = System.Windows.Application.Current.MainWindow;

					vm.ConflictsList = new ObservableCollection<BulkEditConflictModel>();
					// ItemPsn stores each conflict's index in the conflicts list, so the ticked
					// entries can be mapped back to their source rows.
					int i = 0;
					foreach (SourceListItemModel repoItem in conflicts)
					{
						vm.ConflictsList.Add(new BulkEditConflictModel
						{
							ID = repoItem.ID,
							NavClass = ENavigation_Class.ncSource,
							OrigValue = repoItem.REPOSITORYNAME,
							NewValue = repoName,
							ItemPsn = i
						});

						i += 1;
					}

					// SelectedConflicts is reset before the dialog opens. Ticked rows are added
					// only when the dialog returns true; cancelling leaves every conflicting
					// source unchanged.
					vm.SelectedConflicts = null;
					vm.ConflictsHeader = "The following source records already have a repository value that will be overwritten by the new value. Select (checkbox) those records which should still be changed.";
					if (beConflicts.ShowDialog() == true)
					{
						foreach (BulkEditConflictModel conflict in vm.SelectedConflicts)
						{
							newItems.Add(conflicts[conflict.ItemPsn]);
						}
					}

					beConflicts.Close();
				}

				// Sets both the row object and the stored value; a null repoID becomes 0 through
				// GetValueOrDefault.
				foreach (SourceListItemModel res in newItems)
				{
					res.REPOSITORYID = repoID.GetValueOrDefault();
					res.REPOSITORYNAME = repoName;

					_DataService.UpdateSourceReposID(res.SOURCEID, res.REPOSITORYID);
				}
			}

			// Cleanup, closing and the reload run whether or not the editor dialog was accepted.
			vm.Cleanup();

			beView.Close();

			RefreshDataList();
		}

		/// <summary>
		/// Deletes one source; totalCount is the size of the batch it belongs to. If documents
		/// reference the source, the user must confirm. Batches of more than one get a dialog with
		/// a "same answer for all" checkbox, passed in through msgCheckBoxData; a single item gets
		/// a plain Yes/No dialog that defaults to No. Unreferenced sources are deleted without
		/// asking, and an activity entry is recorded before the delete call.
		/// </summary>
		protected override void DeleteItem(object item, int totalCount)
		{
			if (item == null)
				return;

			SourceListItemModel itemToDelete = null;

			switch (_CurrentListType)
			{
				case EListControlTypes.Grid:
					itemToDelete = item as SourceListItemModel;
					break;
				case EListControlTypes.Tree:
					itemToDelete = item as SourceListItemModel;
					break;
			}

			if (itemToDelete == null)
			{
				return;
			}

			bool confirmResult = true;
			// Only the count of documents referencing the source is used, to word the warning and
			// decide whether to ask.
			List<DocListItemModel> docsList = _DataService.GetDocumentsBySource(itemToDelete, false);
			if (docsList.Count > 0)
			{
				confirmResult = false;

				string msg = string.Format("Source {0} is referenced by {1} document(s).", itemToDelete.SOURCEID, docsList.Count.ToString());
				msg = msg + System.Environment.NewLine + "Deleting this source will remove the source reference from these documents.";
				msg = msg + System.Environment.NewLine + "Continue to delete this source?";

				if (totalCount > 1)
				{
					msgCheckBoxData.CheckBoxText = "Use same answer for all other remaining sources";
					if (_DialogService.ShowYesNoChkBoxMessage(msg, "Warning Message", msgCheckBoxData))
					{
						confirmResult = true;
					}
				}
				else if (_DialogService.ShowYesNoMessage(msg, "Warning Message", MessageBoxButtonDefault.No))
				{
					confirmResult = true;
				}
			}

			if (confirmResult)
			{
				_DataService.AddActivity(EActivityAction.Deleted, itemToDelete);
				_DataService.DeleteSource(itemToDelete.SOURCEID, EEditorContext.Document);
			}
		}
		#endregion

		#region - Implementation of Abstract Support Methods
		/// <summary>
		/// Searches GridItemsSet in order for the first row with the same SOURCEID and returns its
		/// position, or -1 when none matches; o is cast to SourceListItemModel.
		/// </summary>
		public override int GetListIndex(Object o)
		{
			for (int i = 0; i < GridItemsSet.Count; i++)
			{
				if (GridItemsSet[i].SOURCEID == ((SourceListItemModel)o).SOURCEID)
				{
					return i;
				}
			}
			return -1;
		}

		/// <summary>
		/// Returns -1 for null, otherwise the object's SOURCEID.
		/// </summary>
		protected override long GetIDNumber(object o)
		{
			if (o == null)
			{
				return -1;
			}
			return (o as SourceListItemModel).SOURCEID;
		}
		#endregion


		#region - Setup Methods

		/// <summary>
		/// Builds the default column layout: fifteen columns with ColumnID 0 to 14. COLUMN0 to
		/// COLUMN3 and USERRATING are visible at positions 0 to 4; the rest are hidden with
		/// PositionIndex -1. Every column with a non-zero SortComparerType uses Custom sort mode,
		/// and the rest use Default.
		/// </summary>
		protected override MainGridSettings GetDefaultCompositeColumnSettings()
		{
			List<MainGridColumnSettings> myCols = new List<MainGridColumnSettings>();
			List<GridSortSettings> mySorts = new List<GridSortSettings>();
			MainGridSettings mainSettings = new MainGridSettings();
			// The lists are attached before they are filled; because they are the same objects,
			// the Add calls below show up in mainSettings. mySorts stays empty, so no default sort
			// is defined.
			mainSettings.Columns = myCols;
			mainSettings.SortDescriptions = mySorts;

			// Header texts put a second caption line below the main one with Environment.NewLine.
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "Source ID" + Environment.NewLine + "(Personal File #)",
				FieldName = "COLUMN0",
				Width = 115,
				TextAlignment = System.Windows.TextAlignment.Left,
				ToolPanelConditionType = 0,
				SortComparerType = 6,
				Visible = true,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 0,
				PositionIndex = 0,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
			});
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "Source Title" + Environment.NewLine + "(Year & Record Type)",
				FieldName = "COLUMN1",
				Width = 350,
				TextAlignment = System.Windows.TextAlignment.Left,
				ToolPanelConditionType = 0,
				SortComparerType = 0,
				Visible = true,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 1,
				PositionIndex = 1,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
			});
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "Source Author" + Environment.NewLine + "(Description)",
				FieldName = "COLUMN2",
				Width = 250,
				TextAlignment = System.Windows.TextAlignment.Left,
				ToolPanelConditionType = 0,
				SortComparerType = 0,
				Visible = true,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 2,
				PositionIndex = 2,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
			});
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "Source Name" + Environment.NewLine + "(Location)",
				FieldName = "COLUMN3",
				Width = 350,
				TextAlignment = System.Windows.TextAlignment.Left,
				ToolPanelConditionType = 0,
				SortComparerType = 0,
				Visible = true,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 3,
				PositionIndex = 3,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
			});
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "Article or Web Page Title",
				FieldName = "ARTICLETITLE",
				Width = 250,
				TextAlignment = System.Windows.TextAlignment.Left,
				ToolPanelConditionType = 0,
				SortComparerType = 0,
				Visible = false,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 4,
				PositionIndex = -1,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
			});
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "Collection Name",
				FieldName = "COLLECTIONNAME",
				Width = 250,
				TextAlignment = System.Windows.TextAlignment.Left,
				ToolPanelConditionType = 0,
				SortComparerType = 0,
				Visible = false,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 5,
				PositionIndex = -1,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
			});
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "Filename",
				FieldName = "FILENAME",
				Width = 150,
				TextAlignment = System.Windows.TextAlignment.Left,
				TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0,
				SortComparerType = 0,
				Visible = false,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 6,
				PositionIndex = -1,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right
			});
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "Alternate ID",
				FieldName = "ALTERNATEID",
				Width = 150,
				TextAlignment = System.Windows.TextAlignment.Left,
				ToolPanelConditionType = 0,
				SortComparerType = 1,
				Visible = false,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 7,
				PositionIndex = -1,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right
			});
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "External ID (RIN)",
				FieldName = "RIN",
				Width = 135,
				TextAlignment = System.Windows.TextAlignment.Left,
				TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 2,
				SortComparerType = 0,
				Visible = false,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 8,
				PositionIndex = -1,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right
			});
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "User ID/ Reference",
				FieldName = "USERID",
				Width = 135,
				TextAlignment = System.Windows.TextAlignment.Left,
				TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0,
				SortComparerType = 7,
				Visible = false,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 9,
				PositionIndex = -1,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right
			});
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "Ancestral File No.",
				FieldName = "AFN",
				Width = 125,
				TextAlignment = System.Windows.TextAlignment.Left,
				TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
				ToolPanelConditionType = 0,
				SortComparerType = 0,
				Visible = false,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 10,
				PositionIndex = -1,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right
			});
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "FamilySearch Family Tree ID",
				FieldName = "FSFT",
				Width = 130,
				TextAlignment = System.Windows.TextAlignment.Left,
				ToolPanelConditionType = 0,
				SortComparerType = 0,
				Visible = false,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 11,
				PositionIndex = -1,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right
			});
			// The rating column is drawn with the RatingStars control and sits at position 4,
			// after the four text columns.
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "User Rating",
				FieldName = "USERRATING",
				Width = 100,
				TextAlignment = System.Windows.TextAlignment.Center,
				ToolPanelConditionType = 2,
				SortComparerType = 0,
				Visible = true,
				CtrlType = EInfoControlType.RatingStars,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 12,
				PositionIndex = 4,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right
			});
			// The two date columns bind the string forms of the dates but sort with comparer type
			// 5 in Custom mode.
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "Date Updated",
				FieldName = "UpdatedDateStr",
				Width = 120,
				TextAlignment = System.Windows.TextAlignment.Left,
				ToolPanelConditionType = 1,
				SortComparerType = 5,
				Visible = false,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 13,
				PositionIndex = -1,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
			});
			myCols.Add(new MainGridColumnSettings()
			{
				HeaderText = "Export Date",
				FieldName = "ExportDateStr",
				Width = 120,
				TextAlignment = System.Windows.TextAlignment.Left,
				ToolPanelConditionType = 1,
				SortComparerType = 5,
				Visible = false,
				CtrlType = EInfoControlType.Undefined,
				AllowEditing = false,
				AllowSorting = true,
				ColumnID = 14,
				PositionIndex = -1,
				SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
				DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
			});

			return mainSettings;
		}
		#endregion
	}
}
