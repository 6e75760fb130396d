/*
 * Shows and edits the source of whatever record an editor holds: its repository, source template,
 * free-text fields and linked media. The record is the current document, the current research
 * task, or a copy kept locally in any other context. Most properties route reads and writes
 * through EditorContext to the data service's current document or task. Messenger messages drive
 * the panel: EditorDataLoadedMessage loads lists and selections, string messages reset it on
 * closing, and FormFieldChangedMessage asks whether a shared source may be edited. Selection
 * setters consult the Allow* checks, which can show a dialog and detach to a new source, then
 * ReplaceSource swaps models while isInitializing suppresses write-back until a queued dispatcher
 * callback clears it.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Microsoft.Win32;
using System.Windows;
using System.Windows.Media;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System.Collections;
using System.Linq;
using System.Windows.Threading;

namespace Fenvalix.MainApp {
	/// <summary>
	/// Every selection change (source, repository, template, form field) goes through the same
	/// gate. A source used by more than one document triggers ShowSourceChangeDialog, and once one
	/// change is accepted, _ChangeSelectionMade lets later changes through without asking again.
	/// </summary>
	public class SourcePanelViewModel : FenvalixPanelViewModel {
		private readonly IDataService _DataService;
		private readonly IEventService _EventService;
		private readonly IFamilyService _FamilyService;
		private readonly IFenvalixDialogService _DialogService;
		private readonly IMediaService _MediaService;
		private readonly IConfigService _ConfigService;
		/// <summary>
		/// Holds the source ID loaded with the record, or -2 when there was none.
		/// ProcessSourceSelectionChange compares against it so the open document is not counted as
		/// a remaining user of its own initial source.
		/// </summary>
		private long _InitialSourceID = -2;
		private string _PriorFilePath = string.Empty;
		/// <summary>
		/// Set after the repository editor dialog closes. The next null repository selection is
		/// then undone, restoring the previous ID, instead of being written to the source.
		/// </summary>
		private bool editActionCompleted = false;
		/// <summary>
		/// True while selections are being set from loaded data. The template setter then stores
		/// only its field, and the repository setter does not write REPOSITORYID back.
		/// ReplaceSource and DocumentDataLoaded clear it through a dispatcher callback at Input
		/// priority, so bindings updated by their notifications still see it set.
		/// </summary>
		private bool isInitializing = false;
		/// <summary>
		/// Kept only in Document context. DocumentDataLoaded consumes it to preselect a source or
		/// repository for a new document, and MsgMonitor clears it on close.
		/// </summary>
		private SetInitialSourceMessage _InitialSource;
		/// <summary>
		/// Typeface, TypeFontSize and DpiScale are the inputs of MeasureString and must be assigned
		/// before it is called.
		/// </summary>
		public Typeface Typeface { get; set; }
		public double TypeFontSize { get; set; }
		public double DpiScale { get; set; }

		/// <summary>
		/// These three backing fields hold what the selectors show. They can differ from the values
		/// on SourceData until a change is accepted or reverted.
		/// </summary>
		private long? _selectedSourceID = null;
		private long? _selectedRepositoryID = null;
		private long? _selectedSrcTemplateCode = null;
		/// <summary>
		/// Read back only in contexts other than Document and Task. The setter still writes it in
		/// every context.
		/// </summary>
		private SOURCEVM _SourceData = null;
		/// <summary>
		/// Returns null when the context's holder (document or task) is not open. This is why most
		/// members below test SourceData for null first.
		/// </summary>
		public SOURCEVM SourceData {
			get {
				switch(EditorContext) {					
					case EEditorContext.Document:
						if (_DataService.GetCurrentDocument() != null) { 
							return _DataService.GetCurrentDocument().SOURCE;
						} else {
							return null;
						}
					case EEditorContext.Task:
						if (_DataService.GetCurrentResearchTask() != null) {
							return _DataService.GetCurrentResearchTask().Source;							
						} else {
							return null;
						}
					default:
						return _SourceData;
				}
			}
			// The value is written through to the holder only when one is present, but always to
			// the local field. SourceMediaLinks is notified too because it is read from the
			// source.
			set {
				switch (EditorContext) {					
					case EEditorContext.Document:
						if (_DataService.GetCurrentDocument() != null) { 
							_DataService.GetCurrentDocument().SOURCE = value;
						}
						break;
					case EEditorContext.Task:
						if (_DataService.GetCurrentResearchTask() != null) {
							_DataService.GetCurrentResearchTask().Source = value;							
						}
						break;
				}
				_SourceData = value;
				RaisePropertyChanged("SourceData");
				RaisePropertyChanged("SourceMediaLinks");
			}
		}

		private long? _SourceID = null;
		/// <summary>
		/// Routed like SourceData. In Document and Task contexts, the setter writes to the current
		/// document or task directly, so one must be open when it is assigned.
		/// </summary>
		public long? SourceID {
			get {
				switch (EditorContext) {					
					case EEditorContext.Document:
						if (_DataService.GetCurrentDocument() != null) { 
								return _DataService.GetCurrentDocument().SOURCEID;
						} else {
							return null;
						}
					case EEditorContext.Task:
						if (_DataService.GetCurrentResearchTask() != null) {
							return _DataService.GetCurrentResearchTask().SOURCEID;							
						} else {
							return null;
						}
					default:
						return _SourceID;
				}
			}
			set {
				switch (EditorContext) {
					case EEditorContext.Document:
						_SourceID = value;
						_DataService.GetCurrentDocument().SOURCEID = value;
						break;
					case EEditorContext.Task:
						_SourceID = value;
						_DataService.GetCurrentResearchTask().SOURCEID = value;
						break;					
					default:
						_SourceID = value;
						break;
				}
			}
		}

		/// <summary>
		/// In Task context this always returns null. CanApplyPrevSrcCmd also requires a current
		/// document, so ApplyPrevSourceCommand stays disabled for tasks.
		/// </summary>
		public long? LastSourceID {
			get {
				switch (EditorContext) {
				
					case EEditorContext.Document:
						if (_DataService.GetCurrentDocument() != null) { 
							return _DataService.GetCurrentDocument().LastSourceIDUsed;
						} else {
							return null;
						}
					case EEditorContext.Task:
						return null; 
					default:
						return _SourceID;
				}
			}
		}

		public bool IsCaseSensitiveAutoFill {
			get {
				return _ConfigService.GetOptions().IsCaseSensitiveAutoFill;
			}
		}

		private EEditorContext _EditorContext;
		public EEditorContext EditorContext {
			get {
				return _EditorContext;
			}
			// Task gets the task caption and every other context gets the record caption. The
			// backing field is written directly, so no PanelCaption change is raised here.
			set {
				_EditorContext = value;
				switch (_EditorContext) {
					
					case EEditorContext.Task:
						_PanelCaption = "Default Source and Repository for information records under this task.";
						break;
					default:
						_PanelCaption = "Source for this record (select one, or leave blank for new source):";
						break;
				}
			}
		}
		private string _PanelCaption;
		public string PanelCaption {
			get {
				return _PanelCaption;
			}
			set {
				_PanelCaption = value;
				RaisePropertyChanged("PanelCaption");
			}
		}

		public DelegateCommand NewRepositoryCommand { get; set; }
		public DelegateCommand EditRepositoryCommand { get; set; }

		public DelegateCommand ApplyPrevSourceCommand { get; set; }
		public DelegateCommand NewSourceCopyCommand { get; set; }
		public DelegateCommand LaunchReposURLCommand { get; set; }
		public DelegateCommand LaunchQuickURLCommand { get; set; }
		public DelegateCommand ApplySourceDetailsCommand { get; set; }

		/// <summary>
		/// Returns false in any context other than Document and Task. The Process* methods then do
		/// nothing and the Allow* checks refuse, unless a change was already accepted.
		/// </summary>
		public bool DataExists {
			get {
				switch (EditorContext) { 
				
					case EEditorContext.Document:
						if (_DataService.GetCurrentDocument() != null) {
							return true;
						} else {
							return false;
						}
					case EEditorContext.Task:
						if (_DataService.GetCurrentResearchTask() != null) {
							return true;
						} else {
							return false;
						}
					default:
						return false;
				}
			}
		}

		public IEnumerable<IndexedNameListItem> SourceTemplatesList { get; set; }
		public ObservableCollection<IndexedNameListItem> RepositoryList { get; set; }
		public ObservableCollection<IndexedNameListItem> SourcesList { get; set; }
		public List<string> URLAutoFillList { get; set; }

		/// <summary>
		/// Returns placeholder text instead of null when no source is open, so the bound text box
		/// shows a message.
		/// </summary>
		public string SourceCapture {
			get {
				if (SourceData != null) {
					return SourceData.BULKCAPTURE;
				} else {
					return "No source currently open.";
				}
			}
			set {
				SourceData.BULKCAPTURE = value;
				RaisePropertyChanged("SourceCapture");
			}
		}

		public string SourceURL {
			get {
				if (SourceData != null) {
					return SourceData.QUICKURL ?? string.Empty;
				} else {
					return string.Empty;
				}
			}
			// Command states are refreshed because LaunchQuickURLCommand is enabled only for a
			// non-empty SourceURL.
			set {
				if (SourceData != null) {
					SourceData.QUICKURL = value;
				}
				RaisePropertyChanged("SourceURL");
				UpdateCommands();
			}
		}

		/// <summary>
		/// Returns an empty string without a source. CanApplySourceDetails then keeps
		/// ApplySourceDetailsCommand disabled.
		/// </summary>
		public string DetailOverride {
			get {
				if(SourceData != null) {
					return SourceData.DETAILOVERRIDE;
				} else {
					return "";
				}
			}
			set {
				if(SourceData != null) {
					SourceData.DETAILOVERRIDE = value;
				}
				RaisePropertiesChanged(new string[] { "DetailOverride" });
			}
		}

		public string SourceRemarks {
			get {
				if (SourceData != null) {
					return SourceData.REMARKS;
				} else {
					return "No source currently open.";
				}
			}
			set {
				SourceData.REMARKS = value;
				RaisePropertyChanged("SourceRemarks");
			}
		}
		public long? SelectedSourceID {
			get {
				if (SourceData != null) {
					return _selectedSourceID;
				} else {
					return null;
				}
			}
			// With no source open, the selection is forced to 0 and the view is notified to reset.
			// Clearing to 0 or null while the current source is unsaved (SOURCEID <= 0) only
			// records 0. Reselecting the source already shown does nothing. Any other value is
			// written to SourceID and loaded by ProcessSourceSelectionChange. Example: source 12
			// is shown and the user picks 15, so _selectedSourceID and SourceID become 15 and
			// source 15 replaces 12.
			set {
				if (value != null) {
					LogUtil.Log("SourcePanelVM: Source Selection made: ", value.ToString());
				}
				if (SourceData == null) {
					_selectedSourceID = 0;
					RaisePropertyChanged("SelectedSourceID");
				} else {
					if (value == 0 || value == null) {
						if (SourceData.SOURCEID <= 0) {
							_selectedSourceID = 0;
							return;
						}
					} else if (value == SourceData.SOURCEID && value == _selectedSourceID) {
						return;
					}
					_selectedSourceID = value ?? 0;
					SourceID = _selectedSourceID;
					ProcessSourceSelectionChange();
					RaisePropertyChanged("SelectedSourceID");
					UpdateCommands();
				}
			}
		}

		public long? SelectedRepositoryID {
			get {
				if (SourceData != null) {
					return _selectedRepositoryID;
				} else {
					return null;
				}
			}
			set {
				if (value != null) {
					LogUtil.Log("SourcePanelVM: Repository Selection made: ", value.ToString());
				}
				// The previous value is kept so that a refused or post-edit change can be restored
				// later.
				var origValue = _selectedRepositoryID;
				// Returns when no source is open, or when the value already matches both the
				// stored selection and the source's REPOSITORYID. This stops notification loops.
				if (SourceData == null || (value == _selectedRepositoryID && value == SourceData.REPOSITORYID)) {
					return;
				}
				_selectedRepositoryID = value;

				// A null selection right after the repository editor closes is reverted rather
				// than applied. The restore is queued at Input priority so it runs after the
				// current setter call has finished.
				if ((_selectedRepositoryID == null) && editActionCompleted) {
					LogUtil.Log("SourcePanel Repos EditActionCompleted, reset selectedReposID to: ", origValue.GetValueOrDefault().ToString());
					editActionCompleted = false;
					Application.Current.Dispatcher.InvokeAsync(new Action(() => {
						_selectedRepositoryID = origValue;
						RaisePropertyChanged("SelectedRepositoryID");
					}), DispatcherPriority.Input);
					return;
				} else if (SourceData != null && AllowRepositorySelectionChange()) {
					LogUtil.Log("SourcePanel Repos changing, orig selectedReposID was: ", origValue.GetValueOrDefault().ToString());
					// Only outside initialization is the selection written back to the source; a
					// null selection is written only when the source held 0.
					if (!isInitializing && (_selectedRepositoryID != null || SourceData.REPOSITORYID == 0)) {
						SourceData.REPOSITORYID = _selectedRepositoryID;
					}

					// The repository view model is reloaded before checking for detachment, so a
					// source copied next carries the right repository.
					ProcessRepositorySelectionChange();
					_ChangeSelectionMade = true;
					// A SOURCEID of -1 means the Allow check just detached the record. A new
					// source is then built by copying the current one, with the chosen repository.
					if (SourceData.SOURCEID == -1) {
						NewSourceFromCopy();
					}
				} else if (SourceData != null) {
					LogUtil.Log("SourcePanel Repos change disallowed, reset selectedReposID to: ", origValue.GetValueOrDefault().ToString());
					Application.Current.Dispatcher.InvokeAsync(new Action(() => {
						_selectedRepositoryID = origValue;
						RaisePropertyChanged("SelectedRepositoryID");
					}), DispatcherPriority.Input);
					_ChangeSelectionMade = false;
				}
				RaisePropertyChanged("SelectedRepositoryID");
				UpdateCommands();
			}
		}

		public long? SelectedSrcTemplateCode {
			get {
				if (SourceData != null) {
					return _selectedSrcTemplateCode;
				} else {
					return null;
				}
			}
			set {
				// Mirrors the repository setter, but during initialization only the field is
				// updated. This happens while ReplaceSource or DocumentDataLoaded align the
				// selector with a loaded source.
				var origValue = _selectedSrcTemplateCode;
				if (value == _selectedSrcTemplateCode) {
					return;
				}
				_selectedSrcTemplateCode = value;
				if (isInitializing) {
					return;
				}
				if (SourceData != null && AllowSourceTypeSelectChange()) {
					LogUtil.Log("SourcePanel TemplateChangingto, orig SrcTemplateCode: ", origValue.GetValueOrDefault().ToString());
					LogUtil.Log("SourcePanel TemplateChangingto, SrcTemplateCode: ", _selectedSrcTemplateCode.GetValueOrDefault().ToString());
					// The new code is stored on the source before ProcessSourceTypeSelectChange,
					// which reads SOURCETEMPLATECODE from SourceData.
					SourceData.SOURCETEMPLATECODE = _selectedSrcTemplateCode;
					ProcessSourceTypeSelectChange();
					_ChangeSelectionMade = true;
					// For a source just detached to -1, the converted model is reinstalled
					// synchronously. SelectedSourceID = 0 then only records 0, because the setter
					// returns early when SOURCEID <= 0.
					if (SourceData.SOURCEID == -1) {  //Calling the Synchronous version of ReplaceSourceModel...					
						isInitializing = true;
						ReplaceSource(SourceData, false);
						SelectedSourceID = 0;
						RaisePropertyChanged("SelectedSourceID");
					}
				} else if (SourceData != null) {
					// Refused: the old template code is restored after the current setter call
					// finishes.
					Application.Current.Dispatcher.InvokeAsync(new Action(() => {
						_selectedSrcTemplateCode = origValue;
						RaisePropertyChanged("SelectedSrcTemplateCode");
					}), DispatcherPriority.Input);
					_ChangeSelectionMade = false;
				}
				RaisePropertyChanged("SelectedSrcTemplateCode");
			}
		}

		/// <summary>
		/// Once a change to the current source has been accepted, the Allow* checks and
		/// FormFieldChanged pass without asking again. Cancelling a dialog, processing a new source
		/// selection, or closing the record clears it.
		/// </summary>
		private bool _ChangeSelectionMade = false;
		private Guid _SourcePanelVMGuid;


		#region Media Handling Properties


		public DelegateCommand ViewMediaCommand { get; set; }
		public DelegateCommand UnlinkMediaCommand { get; set; }
		public DelegateCommand OpenFileSelectCommand { get; set; }
		public DelegateCommand EditMediaCommand { get; set; }
		public DelegateCommand CopyMediaCommand { get; set; }

		private MediaLinkModelVM _selectedSourceMedia = null;
		/// <summary>
		/// Raises a notification only when a different item is selected.
		/// </summary>
		public MediaLinkModelVM SelectedSourceMedia {
			get {
				return _selectedSourceMedia;
			}
			set {
				if (value != _selectedSourceMedia) {
					_selectedSourceMedia = value;
					RaisePropertyChanged("SelectedSourceMedia");
				}
			}
		}

		/// <summary>
		/// Read from the current source and null when none is open. AddMedia checks for that before
		/// adding.
		/// </summary>
		public ChangeTrackingCollection<MediaLinkModelVM> SourceMediaLinks {
			get {
				if (SourceData != null) {
					return SourceData.SourceMediaLinks;
				} else {
					return null;
				}
			}
		}

		private Int64? _RecordID = null;

		private bool primaryVisibility;

		MediaLinkModel _srcMediaLink = null;
		/// <summary>
		/// A working copy edited by MediaEditorView, whose DataContext is this view model.
		/// CheckFile validates its FILEPATH.
		/// </summary>
		public MediaLinkModel SrcMediaLink {
			get {
				return _srcMediaLink;
			}
			set {
				_srcMediaLink = value;
				RaisePropertyChanged("SrcMediaLink");
			}
		}
		#endregion Media Handling Properties

		public bool IsInfoRecEditor {
			get {
				return _EditorContext == EEditorContext.Document;
			}
		}

		public bool PrimaryVisibility {

			get {
				return primaryVisibility;
			}
			set {
				primaryVisibility = value;
				RaisePropertyChanged("PrimaryVisibility");
			}
		}

		/// <summary>
		/// Reading this for URL media also sets the link's USESYSTEMVIEWER to true. The checkbox is
		/// disabled only for URLs.
		/// </summary>
		public bool SystemBoxEnabled {
			get {
				if(SelectedSourceMedia != null) {
					if (SelectedSourceMedia.Media.MEDIATYPE == (int)EMediaType.URL) {
						SelectedSourceMedia.MediaLink.USESYSTEMVIEWER = true;
						return false;
					} else {
						return true;
					}
				} else {
					return true;
				}
			}
		}

		/// <summary>
		/// Pictures, PDFs, text and spreadsheets each follow their own viewer option. URLs, other
		/// types and no selection always show the box.
		/// </summary>
		public bool SystemBoxVisible {
			get {
				if(SelectedSourceMedia != null) {
					switch((EMediaType) SelectedSourceMedia.Media.MEDIATYPE) {
						case EMediaType.Picture:
							return _ConfigService.GetOptions().UseFenvalixImageViewer;
						case EMediaType.URL:
							return true;									
						case EMediaType.PDF:
							return _ConfigService.GetOptions().UseFenvalixPdfViewer;
						case EMediaType.Text:
							return _ConfigService.GetOptions().UseFenvalixTextViewer;
						case EMediaType.EXCEL:
							return _ConfigService.GetOptions().UseFenvalixSpreadsheetViewer;
						default:
							return true;
					}
				} else {
					return true;
				}
				
			}
		}

		/// <summary>
		/// Handlers are registered on the shared DevExpress messenger with this instance as
		/// recipient. Each command pairs an action with a can-execute predicate that UpdateCommands
		/// or the command system re-queries.
		/// </summary>
		public SourcePanelViewModel(IDataService dataService,  IFenvalixDialogService dialogService, IMediaService mediaService, IConfigService configService, IEventService eventService, IFamilyService familyService) {

			_DataService = dataService;
			_DialogService = dialogService;
			_MediaService = mediaService;
			_EventService = eventService;
			_FamilyService = familyService;
			_ConfigService = configService;
			_SourcePanelVMGuid = Guid.NewGuid();
			LogUtil.Log($"SourcePanelViewModel {_SourcePanelVMGuid.ToString()}: Starting Constructor.");

			Messenger.Default.Register<EditorDataLoadedMessage>(this, DocumentDataLoaded);

			Messenger.Default.Register<string>(this, MsgMonitor);
			Messenger.Default.Register<SetInitialSourceMessage>(this, SetInitialSource);
			Messenger.Default.Register<FormFieldChangedMessage>(this, FormFieldChanged);
			Messenger.Default.Register<AddNewMediaFileMessage>(this, AddDroppedMediaFile);
			NewRepositoryCommand = new DelegateCommand(ExecutesNewReposCommand, CanExecNewReposCmd);
			EditRepositoryCommand = new DelegateCommand(ExecutesEditReposCommand, CanExecEditReposCmd);
			NewSourceCopyCommand = new DelegateCommand(ExecutesNewSrcCopyCommand, CanExecNewSrcCopyCmd);
			ApplyPrevSourceCommand = new DelegateCommand(ExecutesApplyPrevSrcCommand, CanApplyPrevSrcCmd);
			LaunchReposURLCommand = new DelegateCommand(ExecuteLaunchReposURL, CanLaunchReposURL);
			LaunchQuickURLCommand = new DelegateCommand(ExecuteLaunchQuickURL, CanLaunchQuickURL);
			ApplySourceDetailsCommand = new DelegateCommand(ExecuteApplySourceDetails, CanApplySourceDetails);

			ViewMediaCommand = new DelegateCommand(ExecuteViewMediaCommand, CanExecViewMediaCmd);
			OpenFileSelectCommand = new DelegateCommand(ExecuteOpenFileSelectCommand, CanExecOpenFileCmd);
			UnlinkMediaCommand = new DelegateCommand(ExecuteUnlinkMediaCommand, CanExecUnlinkMediaCmd);
			EditMediaCommand = new DelegateCommand(ExecutesEditMediaCommand, CanExecEditMediaCmd);
			CopyMediaCommand = new DelegateCommand(ExecutesCopyMediaCommand, CanExecCopyMediaCmd);
		}

		private bool CanApplySourceDetails() {
			return !string.IsNullOrEmpty(DetailOverride);
		}

		/// <summary>
		/// Sends the DetailOverride text in a message for the editor. This panel only builds it;
		/// the DetailType value is passed as is.
		/// </summary>
		private void ExecuteApplySourceDetails() {
			ApplySourceDetailOverrideMessage msg = new ApplySourceDetailOverrideMessage();
			msg.DetailType = 220;
			msg.DetailText = DetailOverride;
			Messenger.Default.Send(msg);
		}

		private bool CanApplyPrevSrcCmd() {
			if(LastSourceID != null && _DataService.GetCurrentDocument() != null) { 
				return true;
			} else {
				return false;
			}
		}


		/// <summary>
		/// Applies the previous source only if its record still exists. The assignment goes through
		/// the SelectedSourceID setter, so the usual save and delete prompts run.
		/// </summary>
		private void ExecutesApplyPrevSrcCommand() {
			if (_DataService.GetDataAccess().GetRecord<SOURCE>(LastSourceID.GetValueOrDefault()) != null) { 
				SelectedSourceID = LastSourceID;				
			}
		}

		/// <summary>
		/// Re-queries only the six repository and source commands. The media commands are not
		/// refreshed here.
		/// </summary>
		private void UpdateCommands() {
			NewRepositoryCommand.RaiseCanExecuteChanged();
			EditRepositoryCommand.RaiseCanExecuteChanged();
			NewSourceCopyCommand.RaiseCanExecuteChanged();
			LaunchReposURLCommand.RaiseCanExecuteChanged();
			LaunchQuickURLCommand.RaiseCanExecuteChanged();
			ApplySourceDetailsCommand.RaiseCanExecuteChanged();
		}

		/// <summary>
		/// A null selection compares false, so the command is disabled then. It is enabled for 0 or
		/// any existing ID.
		/// </summary>
		private bool CanExecNewSrcCopyCmd() {
			if(_selectedSourceID >= 0) {
				return true;
			} else {
				return false;
			}
		}

		private void ExecutesNewSrcCopyCommand() {
			NewSourceFromCopy();
		}

		private bool CanExecEditReposCmd() {
			if (SourceData != null && SourceData.REPOSITORYID != null) {
				return true;
			} else {
				return false;
			}
		}

		/// <summary>
		/// The can-execute check ensures REPOSITORYID is set, so the -1 default is not used. After
		/// the modal editor closes, editActionCompleted makes the next null selection revert, and a
		/// fresh repository list replaces the old collection.
		/// </summary>
		private void ExecutesEditReposCommand() {
			RepositoryEditor reposEditor = new RepositoryEditor(SourceData.REPOSITORYID.GetValueOrDefault(-1));
			reposEditor.Owner = Application.Current.MainWindow;
			reposEditor.ShowDialog();
			reposEditor.Close();
			editActionCompleted = true;
			//Make sure lists are updated...
			RepositoryList = _DataService.GetRepositoriesList();			
			RaisePropertyChanged("RepositoryList");
		}

		private bool CanExecNewReposCmd() {
			return true;
		}

		/// <summary>
		/// After the modal editor, the first repository in the fresh list whose ID is missing from
		/// the current list counts as the new one. It is added to the existing collection and then
		/// selected through the setter, so the Allow check still runs. If the editor was cancelled,
		/// nothing is found and the selection is unchanged.
		/// </summary>
		private void ExecutesNewReposCommand() {
			RepositoryEditor reposEditor = new RepositoryEditor(-1);
			reposEditor.Owner = Application.Current.MainWindow;
			reposEditor.ShowDialog();
			reposEditor.Close();
			//Make sure lists are updated...
			IndexedNameListItem newItem = _DataService.GetRepositoriesList().FirstOrDefault(item => !RepositoryList.Any(old => old.ID == item.ID));
			if (newItem != null) {
				RepositoryList.Add(newItem);
			}
			RaisePropertyChanged("RepositoryList");
			if (newItem != null) {
				SelectedRepositoryID = newItem.ID;
			}
		}

		private bool CanLaunchReposURL() {
			if (SourceData != null && SourceData.Repository != null && !string.IsNullOrEmpty(SourceData.Repository.HOMEPAGEURL)) {
				return true;
			} else {
				return false;
			}
		}

		private void ExecuteLaunchReposURL() {
			_MediaService.DisplayFile(SourceData.Repository.HOMEPAGEURL, EMediaType.URL);
		}

		private bool CanLaunchQuickURL() {			
			if (!string.IsNullOrEmpty(SourceURL)) {
				return true;
			} else {
				return false;
			}
		}

		private void ExecuteLaunchQuickURL() {
			_MediaService.DisplayFile(SourceURL, EMediaType.URL);
		}

		/// <summary>
		/// Returns true when the source is new, used by at most one record, or the user chooses to
		/// continue or detach. Detaching sets the IDs to -1 and the field with info type
		/// Constants.SOURCE_ID_INFOTYPECODE to "New" so edits go to a new source. Cancel returns false and the
		/// caller reverts the selection.
		/// </summary>
		private bool AllowSourceTypeSelectChange() {
			// Once a change has been accepted, further changes to this source need no new
			// confirmation.
			if(_ChangeSelectionMade) { 
				return true;
			}
			if (DataExists == true) {
				if (SourceID <= 0) {
					return true;
				}
				// A null SourceID is not caught by the <= 0 test, since a lifted comparison with
				// null is false. The lookup then runs with -2.
				List<DocListItemModel> _DocumentsList = _DataService.GetDocumentsBySourceID(SourceID ?? -2);
				if (_DocumentsList.Count > 1) {
					switch (_DialogService.ShowSourceChangeDialog(_DocumentsList, EditorContext)) {
						case EApplySourceChange.Continue:
							return true;
						case EApplySourceChange.DefaultSource:
							SourceData.SOURCEID = -1;
							SourceID = -1;
							foreach (SOURCEFIELDCONTENTVM sourceFieldContent in SourceData.SourceContentRecs) {
								if (sourceFieldContent.INFOTYPECODE == Constants.SOURCE_ID_INFOTYPECODE) {
									sourceFieldContent.FIELDVALUE = "New";
								}
							}
							ChangeInfoTypeValueMessage msgInfoTypeVal = new ChangeInfoTypeValueMessage();
							msgInfoTypeVal.FieldInfoType = Constants.SOURCE_ID_INFOTYPECODE;
							msgInfoTypeVal.NewFieldValue = "New";
							Messenger.Default.Send(msgInfoTypeVal);
							return true;
						case EApplySourceChange.Cancel:
							_ChangeSelectionMade = false;
							break;
					}
				} else {
					return true;
				}
			}
			//No data or no source currently selected for change prevention - leave blank so no logging...
			return false;
		}
		
		/// <summary>
		/// Ignored outside Document context, because only new documents apply an initial source.
		/// </summary>
		public void SetInitialSource(SetInitialSourceMessage obj) {
			if(_EditorContext == EEditorContext.Document) { 
				_InitialSource = obj;
			}
		}

		/// <summary>
		/// Skipped when no document or task is open, or when the template code is missing or not
		/// positive. The data service returns a converted model, and assigning it through the
		/// SourceData setter stores it on the holder. The refresh message tells the editor to
		/// rebuild its fields.
		/// </summary>
		private void ProcessSourceTypeSelectChange() {
			if (DataExists == false || !_selectedSrcTemplateCode.HasValue || _selectedSrcTemplateCode <= 0) return;
			if (SourceData != null) {
				SourceData = _DataService.ChangeSourceType(SourceData.SOURCETEMPLATECODE, SourceData, EditorContext);
				EditorRefreshMessage msg = new EditorRefreshMessage();
				msg.EditorContext = EditorContext;
				Messenger.Default.Send(msg);
			}
		}

		/// <summary>
		/// Commits the stored repository selection the same way the setter's accepting branch does,
		/// but always writes REPOSITORYID, with no initialization guard. When refused, it only
		/// re-raises the notification and does not restore an earlier value.
		/// </summary>
		public void CheckReposSelection () {
			if (SourceData != null && AllowRepositorySelectionChange()) {
				SourceData.REPOSITORYID = _selectedRepositoryID;
				ProcessRepositorySelectionChange();
				_ChangeSelectionMade = true;
				if (SourceData.SOURCEID == -1) {
					NewSourceFromCopy();
				}
			} else if (SourceData != null) {
				Application.Current.Dispatcher.InvokeAsync(new Action(() => {
					RaisePropertyChanged("SelectedRepositoryID");
				}), DispatcherPriority.Input);
				_ChangeSelectionMade = false;
			}
			RaisePropertyChanged("SelectedRepositoryID");
			UpdateCommands();
		}

		/// <summary>
		/// Commits the stored source selection only when it differs from SourceID, then loads that
		/// source.
		/// </summary>
		public void CheckSourceSelection() {
			if(SourceID != _selectedSourceID) { 
				SourceID = _selectedSourceID;
				ProcessSourceSelectionChange();
				RaisePropertyChanged("SelectedSourceID");
				UpdateCommands();
			}
		}

		/// <summary>
		/// Before switching, an unsaved new source with a title or label can be saved, and changes
		/// to an existing source can be saved. The old source is then offered for immediate
		/// deletion when no documents or tasks reference it. The new source is loaded for SourceID,
		/// or -1 when null, using the current template code.
		/// </summary>
		private void ProcessSourceSelectionChange() {
			bool doNotDelete = false;
			if (DataExists == false || _selectedSourceID == null) return;
			if(SourceData != null) {
				if (SourceData.SOURCEID <= 0) { //Source that user has been editing is a new source...
					if (!string.IsNullOrEmpty(SourceData.SOURCETITLE) || !string.IsNullOrEmpty(SourceData.SOURCELABEL)) { //Check if user entered anything.
						if (_DialogService.ShowYesNoMessage(
							"You have chosen to switch sources.  Data were already entered for a new source.  Save current entries as a new source before switching sources?",
							"Save Data to New Source",
							MessageBoxButtonDefault.No,
							null) == true) {
							_DataService.SaveSourceModel(SourceData, EditorContext);
						}
					}
				}
				if (SourceData.SOURCEID > 0) {
					if (SourceData.IsChanged == true) {
						if (_DialogService.ShowYesNoMessage(
							"You have chosen to switch sources.  Changes have been made to the previous source.  Save changes to previous source before switching sources?",
							"Save Data to Existing Source",
							MessageBoxButtonDefault.No,
							null) == true) {
							_DataService.SaveSourceModel(SourceData, EditorContext);
						}
					}

					//Deletes the previous source if it is orphaned by the switch-can't see an easy way to undo it though...
					List<DocListItemModel> docsList = _DataService.GetDocumentsBySourceID(SourceData.SOURCEID);
					List<PlanningListItemModel> tasksList = _DataService.GetTasksBySourceID(SourceData.SOURCEID);
					// Example: documents 40 and 41 use source 7, document 40 is open, and 7 was
					// its initial source. The count is 2 − 1 = 1, so no deletion is offered.
					int recCount = docsList.Count + tasksList.Count;
					if (_DataService.GetCurrentDocument() != null && _DataService.GetCurrentDocument().DocumentID > 0 && SourceData.SOURCEID == _InitialSourceID) {
						//NOTE:  Although CurrentDocument if has an ID of -1 is still included in the above list, so  when a user has a valid document open and select the source
						// used for that document, DocCount will show 2.
						//The unfortunate part is that this works if there are other instances of the source, but if not, switching back to the original source would
						// cause the current document to show zero counts for the document.  This should not be a problem in most cases though because switching back to the
						// original source would not generally be done for a source that is referenced nowhere else. So ignore this is only one in the list (i.e. deferred save of current doc)
						// and don't worry about the deletion code below being triggred.
						recCount--;
					}
					if (recCount == 0) {
						if (_DialogService.ShowYesNoMessage("The previous source is not associated with any other documents.  Delete it?" + Environment.NewLine + "Note: The source record will be immediately deleted and cannot be cancelled.",
							"Deletion of Previous Source",
							MessageBoxButtonDefault.No,
							null) == true) {
							// The activity is logged before the delete, while SourceData still
							// describes the removed source. The flag makes ReplaceSource reload
							// the sources list so the deleted entry disappears.
							_DataService.AddActivity(EActivityAction.Deleted, SourceData);
							_DataService.DeleteSource(SourceData.SOURCEID, EditorContext);
							doNotDelete = true;
						}
					}
					docsList.Clear();
				}				
			}
			
			SOURCEVM newSourceVM = _DataService.GetSource(SourceID.GetValueOrDefault(-1), _selectedSrcTemplateCode, EditorContext);
			// Set before ReplaceSource so that selector notifications raised during the swap do
			// not write back or trigger another template change.
			isInitializing = true;
			_ChangeSelectionMade = false;
			ReplaceSource(newSourceVM, doNotDelete);
			
		}

		/// <summary>
		/// Builds a blank source, copies the current source's content into it (or a second blank's
		/// when none is open), and applies the selected repository. It then installs the result
		/// without reloading the sources list and records the selection as 0.
		/// </summary>
		private void NewSourceFromCopy() {
			//Logic to make a new source based on the currently displayed one.
			if(_selectedSourceID == null) { return; }
			SOURCEVM newSourceVM = _DataService.GetSource(-1, _selectedSrcTemplateCode, EditorContext);
			SOURCEVM copyFromSource = SourceData;
			if(copyFromSource == null) {
				copyFromSource = _DataService.GetSource(-1, _selectedSrcTemplateCode, EditorContext);
			}
			if (copyFromSource != null) {
				_DataService.TransferSourceContent(copyFromSource, newSourceVM, EditorContext);
				if (_selectedRepositoryID != null) {
					newSourceVM.REPOSITORYID = _selectedRepositoryID;
					newSourceVM.Repository = _DataService.GetRepositoryVM(_selectedRepositoryID);
				}
			}
			isInitializing = true;
			ReplaceSource(newSourceVM, false);
			SelectedSourceID = 0;
			RaisePropertyChanged("SelectedSourceID");
		}

		private void FormFieldChanged(FormFieldChangedMessage obj) {
			// No prompt is shown when a change was already accepted, when no source is open, or
			// when the source is already detached (-1).
			if(_ChangeSelectionMade || SourceData == null || SourceData.SOURCEID == -1) { return; }//This last test is - for now - to allow source being edited by user to be changed without pop-up messages; 
			//field changes made to an existing source DO trigger the standard message...
			if (AllowFieldChange()) {
				// If the user picked the detach option in AllowFieldChange, SOURCEID is now -1 and
				// the edit goes to a fresh copy.
				if(SourceData.SOURCEID == -1) {
					NewSourceFromCopy();
				}
				obj.FormFieldModel.CancelChange = false;
			} else {
				// Refused: the field's original data is put back and CancelChange tells the form
				// to discard the edit.
				obj.FormFieldModel.Data = obj.FormFieldModel.OriginalData;
				obj.FormFieldModel.CancelChange = true;
			}
		}

		/// <summary>
		/// Makes the same decision as AllowSourceTypeSelectChange, for edits to individual form
		/// fields.
		/// </summary>
		public bool AllowFieldChange() {
			if (_ChangeSelectionMade) {
				return true;
			}
			if (DataExists == true) {
				if (SourceID <= 0) {
					return true;
				}
				List<DocListItemModel> _DocumentsList = _DataService.GetDocumentsBySourceID(SourceID ?? -2);
				if (_DocumentsList.Count > 1) {					
					switch (_DialogService.ShowSourceChangeDialog(_DocumentsList, EditorContext)) {
						case EApplySourceChange.Continue:
							return true;
						case EApplySourceChange.DefaultSource:
							SourceData.SOURCEID = -1;
							SourceID = -1;
							foreach(SOURCEFIELDCONTENTVM sourceFieldContent in SourceData.SourceContentRecs) {
								if(sourceFieldContent.INFOTYPECODE == Constants.SOURCE_ID_INFOTYPECODE) {
									sourceFieldContent.FIELDVALUE = "New";
								}
							}
							ChangeInfoTypeValueMessage msgInfoTypeVal = new ChangeInfoTypeValueMessage();
							msgInfoTypeVal.FieldInfoType = Constants.SOURCE_ID_INFOTYPECODE;
							msgInfoTypeVal.NewFieldValue = "New";
							Messenger.Default.Send(msgInfoTypeVal);							
							return true;
						case EApplySourceChange.Cancel:
							_ChangeSelectionMade = false;
							break;
					}
				} else {
					return true;
				}
			}
			//No data or no source currently selected for change prevention - leave blank so no logging...
			return false;
		}

		/// <summary>
		/// Same decision as AllowFieldChange, except that a source with no repository yet may
		/// receive one without asking.
		/// </summary>
		public bool AllowRepositorySelectionChange() {
			if (_ChangeSelectionMade) {
				return true;
			}
			if (DataExists == true) {
				if (SourceID <= 0) {
					return true;
				}
				if (SourceData != null && SourceData.REPOSITORYID == null) {
					return true;
				}
				List<DocListItemModel> _DocumentsList = _DataService.GetDocumentsBySourceID(SourceID ?? -2);
				if (_DocumentsList.Count > 1) {
					switch (_DialogService.ShowSourceChangeDialog(_DocumentsList, EditorContext)) {
						case EApplySourceChange.Continue:
							return true;
						case EApplySourceChange.DefaultSource:
							SourceData.SOURCEID = -1;
							SourceID = -1;
							foreach(SOURCEFIELDCONTENTVM sourceFieldContent in SourceData.SourceContentRecs) {
								if(sourceFieldContent.INFOTYPECODE == Constants.SOURCE_ID_INFOTYPECODE) {
									sourceFieldContent.FIELDVALUE = "New";
								}
							}
							ChangeInfoTypeValueMessage msgInfoTypeVal = new ChangeInfoTypeValueMessage();
							msgInfoTypeVal.FieldInfoType = Constants.SOURCE_ID_INFOTYPECODE;
							msgInfoTypeVal.NewFieldValue = "New";
							Messenger.Default.Send(msgInfoTypeVal);							
							return true;
						case EApplySourceChange.Cancel:
							_ChangeSelectionMade = false;
							break;
					}
				} else {
					return true;
				}
			}
			//No data or no source currently selected for change prevention - leave blank so no logging...
			return false;
		}

		/// <summary>
		/// The repository view model is fetched only when it is missing or belongs to a different
		/// ID than REPOSITORYID.
		/// </summary>
		public void ProcessRepositorySelectionChange() {
			LogUtil.Log($"SourcePanelViewModel {_SourcePanelVMGuid.ToString()}: ProcessRepositorySelectionChange.");
			if (DataExists && SourceData != null) {
				if (SourceData.Repository == null || SourceData.Repository.REPOSITORYID != SourceData.REPOSITORYID) {
					SourceData.Repository = _DataService.GetRepositoryVM(SourceData.REPOSITORYID);
				}
			}
		}

		/// <summary>
		/// Acts only when the URLTransferMode option is on and QUICKURL is non-empty. It sends the
		/// URL for the field of type SOURCE_SRCURL_INFOTYPECODE, together with a prompt format
		/// containing one {0} placeholder.
		/// </summary>
		public void ProcessQuickURLUpdate() {
			if (SourceData != null && _ConfigService.GetOptions().URLTransferMode == true) {
				string approvalMessageFormat = "The current URL for the publisher in this record is {0}. Replace it with the URL just entered?";

				if (!string.IsNullOrEmpty(SourceData.QUICKURL)) {
					FormUpdateNeededMessage formUpdateMsg = new FormUpdateNeededMessage();
					formUpdateMsg.InfoTypeCode = Constants.SOURCE_SRCURL_INFOTYPECODE;
					formUpdateMsg.NewValue = SourceData.QUICKURL;
					formUpdateMsg.ApprovalMessageFormat = approvalMessageFormat;
					formUpdateMsg.EditContext = this.EditorContext;
					Messenger.Default.Send(formUpdateMsg);
				}
			}
		}		

		/// <summary>
		/// SourceData is assigned first so that SourceID and every derived property read the new
		/// source. In Task context, the task pane's repository, label and title are copied over.
		/// The repository and template selections are always re-synced from the new source, but the
		/// sources list and source selection only when refreshSourcesList is true. isInitializing
		/// is cleared through a queued callback after these notifications.
		/// </summary>
		private void ReplaceSource(SOURCEVM newSourceVM, bool refreshSourcesList) {
			SourceData = newSourceVM;
			SourceID = newSourceVM.SOURCEID;
			if (EditorContext == EEditorContext.Task && _DataService.GetCurrentResearchTask() != null) {
				//Need to update the displayed values in the research task pane
				_DataService.GetCurrentResearchTask().RepositoryName = SourceData.Repository?.REPOSITORYNAME;
				_DataService.GetCurrentResearchTask().SourceName = SourceData.SOURCELABEL;
				_DataService.GetCurrentResearchTask().SourceTitle = SourceData.SOURCETITLE;
			}

			RaisePropertyChanged("MediaLinks");
			RaisePropertyChanged("SourceCapture");
			RaisePropertyChanged("SourceURL");
			RaisePropertiesChanged(new string[] { "DetailOverride" });
			RaisePropertyChanged("SourceRemarks");

			if (refreshSourcesList) {
				SourcesList = _DataService.GetSourceTitlesList();
				_selectedSourceID = SourceID;
			}

			_selectedRepositoryID = SourceData.REPOSITORYID;
			RaisePropertyChanged("SelectedRepositoryID");
			_selectedSrcTemplateCode = SourceData.SOURCETEMPLATECODE;
			RaisePropertyChanged("SelectedSourceID");
			RaisePropertyChanged("SourcesList");
			RaisePropertyChanged("SelectedSrcTemplateCode");

			EditorRefreshMessage msg = new EditorRefreshMessage();
			msg.EditorContext = EditorContext;
			Messenger.Default.Send(msg);

			Application.Current.Dispatcher.InvokeAsync(new Action(() => {
				isInitializing = false;
			}), DispatcherPriority.Input);
		}


		#region Media Processing

		private bool CanExecCopyMediaCmd() {
			if (SelectedSourceMedia != null) {
				return true;
			} else {
				return false;
			}
		}

		/// <summary>
		/// Sends the selected media's path, detected type and metadata as a copy request owned by
		/// DOCUMENT. AddDroppedMediaFile accepts only SOURCEPANEL, so this panel does not consume
		/// its own request.
		/// </summary>
		private void ExecutesCopyMediaCommand() {
			string copyImageTitle = _selectedSourceMedia.Media.TITLE;
			string copyImageTags = _selectedSourceMedia.Media.TAGS;
			string copyImageDescription = _selectedSourceMedia.MediaLink.DESCRIPTION;
			string copyImageFileRef = _selectedSourceMedia.Media.FILINGREF;

			AddNewMediaFileMessage copyMediaMsg = new AddNewMediaFileMessage();
			copyMediaMsg.FilePath = _selectedSourceMedia.Media.FILEPATH;
			copyMediaMsg.MediaType = _MediaService.DetermineType(_selectedSourceMedia.Media.FILEPATH);
			copyMediaMsg.MediaOwnerType = EMediaOwnerType.DOCUMENT;
			copyMediaMsg.IsCopy = true;
			copyMediaMsg.Title = copyImageTitle;
			copyMediaMsg.Tags = copyImageTags;
			copyMediaMsg.Description = copyImageDescription;
			copyMediaMsg.FileRef = copyImageFileRef;
			Messenger.Default.Send(copyMediaMsg);
		}

		/// <summary>
		/// Validates the path being edited in SrcMediaLink. On failure it shows the error title and
		/// text and returns false.
		/// </summary>
		public bool CheckFile() {
			//Below does not catch UNC path without a server name...
			if (!PathEx.IsFilePathLegitimate(SrcMediaLink.Media.FILEPATH, out string errTitle, out string errMsg, out Exception exception)) {
				_DialogService.ShowErrorMessage(errTitle, errMsg, null);
				return false;
			}
			return true;
		}

		private bool CanExecEditMediaCmd() {
			if (_selectedSourceMedia != null) {
				return true;
			} else {
				return false;
			}
		}

		/// <summary>
		/// Edits a detached MediaLinkModel copy, so cancelling leaves the selected link untouched.
		/// On OK, DisplayOnEdit and IsPrimary stay exclusive across the source's links. Example:
		/// links A, B and C with B primary; marking A primary clears all three and then sets A. The
		/// editor's DataContext and Owner are cleared before it is closed.
		/// </summary>
		private void ExecutesEditMediaCommand() {
			MediaEditorView editor = new MediaEditorView();
			editor.DataContext = this;
			editor.Owner = Application.Current.MainWindow;

			SrcMediaLink = new MediaLinkModel() {
				DisplayOnEdit = SelectedSourceMedia.DisplayOnEdit == true ? true : false,
				IsPrimary = SelectedSourceMedia.IsPrimary == true ? true : false,
				Media = new MEDIA() {
					TITLE = SelectedSourceMedia.Media.TITLE,
					FILEPATH = SelectedSourceMedia.Media.FILEPATH,					
					TAGS = SelectedSourceMedia.Media.TAGS,					
				},
				MediaLink = new OWNERMEDIALINK() {
					USESYSTEMVIEWER = SelectedSourceMedia.MediaLink.USESYSTEMVIEWER == true ? true : false,
					DESCRIPTION = SelectedSourceMedia.MediaLink.DESCRIPTION
				}
			};

			if (editor.ShowDialog() == true) {
				if (SrcMediaLink.DisplayOnEdit == true) {
					foreach (var mediaRec in SourceData.SourceMediaLinks) {
						mediaRec.DisplayOnEdit = false;
					}
				}
				SelectedSourceMedia.DisplayOnEdit = SrcMediaLink.DisplayOnEdit;
				if (SrcMediaLink.IsPrimary == true) {
					foreach (var mediaRec in SourceData.SourceMediaLinks) {
						mediaRec.IsPrimary = false;
					}
				}
				SelectedSourceMedia.IsPrimary = SrcMediaLink.IsPrimary;
				SelectedSourceMedia.MediaLink.USESYSTEMVIEWER = SrcMediaLink.MediaLink.USESYSTEMVIEWER;

				SelectedSourceMedia.Media.TITLE = SrcMediaLink.Media.TITLE;
				SelectedSourceMedia.Media.FILEPATH = SrcMediaLink.Media.FILEPATH;
				SelectedSourceMedia.Media.TAGS = SrcMediaLink.Media.TAGS;
				SelectedSourceMedia.MediaLink.DESCRIPTION = SrcMediaLink.MediaLink.DESCRIPTION;
			}
			_srcMediaLink = null;
			editor.DataContext = null;
			editor.Owner = null;
			editor.Close();
			editor = null;
			return;
		}

		private bool CanExecOpenFileCmd() {
			return true;
		}

		private void ExecuteOpenFileSelectCommand() {
			try {
				LogUtil.Log("OpenFileSelectCommand:  Start");
				OpenFileDialog fileSelector = new OpenFileDialog {
					Title = "Select desired media file"
				};
				fileSelector.ShowDialog();
				// FileName stays empty when the dialog is cancelled, so nothing is added.
				if (fileSelector.FileName != string.Empty) {
					AddMedia(fileSelector.FileName);
				}
			} catch (Exception e) {
				LogUtil.LogException(e);
				_DialogService.ShowExceptionMessage("Error while selecting a media file", "Report this to Fenvalix support, but safe to proceed.", e.Message, true, null);
			}
		}

		private bool CanExecUnlinkMediaCmd() {
			if (SelectedSourceMedia != null) {
				return true;
			} else {
				return false;
			}
		}

		/// <summary>
		/// The removal is bracketed by CriticalActionInProgress true and false messages. The path
		/// is read before the link is removed and the selection cleared, so it can still be logged.
		/// </summary>
		private void ExecuteUnlinkMediaCommand() {
			MediaActivityInProgressMessage msg = new MediaActivityInProgressMessage();
			msg.CriticalActionInProgress = true;
			Messenger.Default.Send(msg);

			string filePath = SelectedSourceMedia.Media.FILEPATH;
			SourceData.SourceMediaLinks.Remove(SelectedSourceMedia);
			SelectedSourceMedia = null;
			string debugMsg = string.Format("Execute UNLINK MediaCmd:  Sending UnloadViewer Msg {0}", filePath);
			LogUtil.Log(debugMsg);

			Messenger.Default.Send("SOURCE DATA UPDATE");
			msg = new MediaActivityInProgressMessage();
			msg.CriticalActionInProgress = false;
			Messenger.Default.Send(msg);
		}

		/// <summary>
		/// Handles only messages addressed to the source panel that carry a path. Copy requests
		/// pass their metadata through to AddMedia.
		/// </summary>
		private void AddDroppedMediaFile(AddNewMediaFileMessage msg) {
			if (msg.MediaOwnerType == EMediaOwnerType.SOURCEPANEL && !string.IsNullOrEmpty(msg.FilePath)) {

				if (msg.IsCopy == true) {
					AddMedia(msg.FilePath, msg);
				} else {
					AddMedia(msg.FilePath);
				}
			}
			return;
		}
		/// <summary>
		/// Adds the link under owner type SOURCE. When no path was given, the last link gets a
		/// placeholder title. Example: adding to an empty list leaves a count of 1, so that link
		/// becomes primary. Critical-action messages bracket the whole step even when nothing is
		/// added.
		/// </summary>
		private void AddMedia(string filePath, AddNewMediaFileMessage copyMsg = null) {
			MediaActivityInProgressMessage msg = new MediaActivityInProgressMessage();
			msg.CriticalActionInProgress = true;
			Messenger.Default.Send(msg);

			if (SourceMediaLinks != null) {
				if (_DataService.AddNewMediaLink(SourceMediaLinks, _RecordID, EMediaOwnerType.SOURCE, filePath, null, copyMsg)) {
					int docMediaCount = SourceMediaLinks.Count;
					if (docMediaCount > 0 && string.IsNullOrEmpty(filePath)) {
						SourceMediaLinks[docMediaCount - 1].Media.TITLE = "No filepath or URL for this item.";
					}
					if (docMediaCount == 1) {
						SourceMediaLinks[0].IsPrimary = true;
					}
					Messenger.Default.Send("DOCUMENT DATA UPDATE");
				}
			}

			msg = new MediaActivityInProgressMessage();
			msg.CriticalActionInProgress = false;
			Messenger.Default.Send(msg);
		}

		private bool CanExecViewMediaCmd() {
			return true;
		}

		private void ExecuteViewMediaCommand() {
			try {
				LogUtil.Log($"Media Panel: ExecuteViewMediaCommand... {SelectedSourceMedia.Media.FILEPATH}");
				// Uses the stored media type to choose the viewer, not the file extension.
				_MediaService.DisplayFile(SelectedSourceMedia.Media.FILEPATH, (EMediaType)SelectedSourceMedia.Media.MEDIATYPE);
				LogUtil.Log("ExecuteViewMediaCommand Completed........");
			} catch (Exception e) {
				LogUtil.LogException(e);
				_DialogService.ShowExceptionMessage("Error while displaying a media file using the System Viewer option.", "Report this to Fenvalix support.", e.Message, true, null);
			}
		}

		public void ProcessDragEnter(DragEventArgs e) {
			_MediaService.ProcessDragEnter(e);
		}

		public void ProcessDragOver(DragEventArgs e) {
			_MediaService.ProcessDragOver(e);
		}

		/// <summary>
		/// The drop is tagged with the SOURCEPANEL owner type, which is the type
		/// AddDroppedMediaFile accepts.
		/// </summary>
		public void ProcessDragDrop(DragEventArgs e) {
			_MediaService.ProcessDragDrop(e, EMediaOwnerType.SOURCEPANEL);
		}
		#endregion Media Processing

		/// <summary>
		/// Ignores loads for other contexts. A blank source is created when the holder has none.
		/// The lists are loaded and the selection fields are synced directly, bypassing their
		/// setters, and the initial source ID is recorded (-2 when none). The queued callback then
		/// clears isInitializing and, for a new document, selects the initial source ID if
		/// positive, otherwise the initial repository ID if positive. This goes through the setters
		/// so normal processing runs.
		/// </summary>
		private void DocumentDataLoaded(EditorDataLoadedMessage obj) {
			if (obj.EditorContext != EditorContext) return;
			isInitializing = true;
			if (DataExists == false) return;
			if(SourceData == null) {
				SourceData = _DataService.GetSource(-1, _selectedSrcTemplateCode, EditorContext);
			}
			if (EditorContext == EEditorContext.Document) {
				// The primary-media option is shown only for photo, map and video templates in the
				// record editor.
				PrimaryVisibility = (obj.TemplateCode == Constants.PHOTO_TEMPLATE || obj.TemplateCode == Constants.MAP_TEMPLATE || obj.TemplateCode == Constants.VIDEO_TEMPLATE);
			} else {
				PrimaryVisibility = false;
			}
			RaisePropertyChanged("SourceCapture");
			RaisePropertyChanged("SourceRemarks");
			RaisePropertyChanged("SourceMediaLinks");
			RaisePropertyChanged("SourceURL");
			RaisePropertiesChanged(new string[] { "DetailOverride" });
			RaisePropertyChanged("IsInfoRecEditor");
			RepositoryList = _DataService.GetRepositoriesList();
			SourcesList = _DataService.GetSourceTitlesList();
			URLAutoFillList = _DataService.GetQuickURLList();
			RaisePropertiesChanged(new string[] {"URLAutoFillList"});
			SourceTemplatesList = _DataService.GetSourceTemplatesList();			
			RaisePropertyChanged("SourceTemplatesList");

			_selectedSourceID = SourceID;
			_InitialSourceID = _selectedSourceID.GetValueOrDefault(-2);
			_selectedRepositoryID = SourceData.REPOSITORYID;
			RaisePropertyChanged("SelectedRepositoryID");
			RaisePropertyChanged("RepositoryList");
			RaisePropertyChanged("SelectedSourceID");
			RaisePropertyChanged("SourcesList");
			LogUtil.Log("DocumentDataLoaded... SelectedRepositoryID: ", _selectedRepositoryID.GetValueOrDefault().ToString());
			_selectedSrcTemplateCode = SourceData.SOURCETEMPLATECODE;
			RaisePropertyChanged("SelectedSrcTemplateCode");

			Application.Current.Dispatcher.InvokeAsync(new Action(() => {
				isInitializing = false;
				if(_InitialSource != null && _InitialSource.IsNewDoc) {
					if (_InitialSource.SourceID != null && _InitialSource.SourceID > 0) {
						SelectedSourceID = _InitialSource.SourceID;
					} else if (_InitialSource.RepositoryID != null && _InitialSource.RepositoryID > 0) {
						SelectedRepositoryID = _InitialSource.RepositoryID;
						LogUtil.Log("DocumentDataLoaded... Invoked SelectedRepositoryID: ", SelectedRepositoryID.ToString());
					}
				}
			}), DispatcherPriority.Input);
			UpdateCommands();
		}

		/// <summary>
		/// Lays out the text with the current typeface, size and DPI scale and returns its width
		/// and height.
		/// </summary>
		public System.Windows.Size MeasureString(string candidate) {
			var formattedText = new FormattedText(
				candidate,
				System.Globalization.CultureInfo.CurrentCulture,
				FlowDirection.LeftToRight,
				Typeface,
				TypeFontSize,
				Brushes.Black,
				DpiScale);

			return new System.Windows.Size(formattedText.Width, formattedText.Height);
		}

		/// <summary>
		/// On a closing message for this panel's context, the pending initial source, the local
		/// source and the accepted-change flag are reset. _SourceData is cleared directly, so no
		/// notification is raised.
		/// </summary>
		private void MsgMonitor(string msg) {
			if (msg == "DOCUMENT CLOSING"  && EditorContext == EEditorContext.Document) {
				UpdateCommands();
				_InitialSource = null;
				_SourceData = null;
				_ChangeSelectionMade = false;
			} else if (msg == "ACTIVITY CLOSING" && EditorContext == EEditorContext.Task) {
				UpdateCommands();
				_InitialSource = null;
				_SourceData = null;
				_ChangeSelectionMade = false;
			}
		}

		/// <summary>
		/// Assigning null through the SourceData setter also clears the source on a current
		/// document or task that is still open.
		/// </summary>
		public void Cleanup() {
			Messenger.Default.Unregister<EditorDataLoadedMessage>(this, DocumentDataLoaded);
			Messenger.Default.Unregister<string>(this, MsgMonitor);
			SourceData = null;
		}
	}
}
