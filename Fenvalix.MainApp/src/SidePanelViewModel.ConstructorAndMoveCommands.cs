/*
 * Handles the side panel's event and family trees. It wires up the panel's services, message
 * handlers and commands, pushes a chosen source-detail text into matching event rows, and moves,
 * adds and removes families, family members, events and event participants. Every changing command
 * follows the same pattern. It returns at once if _CommandInProgress is set, sets the flag and
 * calls UpdateCommands so all listed commands report disabled, then calls the family or event
 * service and raises a change on the affected items set. Finally it clears the flag and refreshes
 * the commands again, whether the service call succeeded or was caught and logged. The move and
 * remove checks read the shared selection state (SelectedFamily/_selectedFamilys and
 * SelectedEvent/_selectedEvents) rather than the command parameter.
 */
using System.Windows;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Shell;
using System.Media;
using System.Linq;
using System.Linq.Expressions;

namespace Fenvalix.MainApp {
	public partial class SidePanelViewModel:FenvalixPanelViewModel {
		string _PriorFilePath = string.Empty;
		private string _SubjectOverlayText = "";
		private bool _ShowOverlay = true;

		#region Properties
		/// <summary>
		/// Text that ApplySourceDetails writes into Column2Text of every event row whose
		/// ExportTypeCode matches SelectedLineType. It is reset to empty after each apply, and an
		/// empty value makes the apply ask for confirmation first.
		/// </summary>
		public string SelectedLineText { get; set; } = string.Empty;
		

		#endregion Properties
		/// <summary>
		/// Stores the injected services and clears the current document and both freshness flags.
		/// It then builds the parent/child relation lookup if needed, subscribes to messages and
		/// creates every command before the view binds to them.
		/// </summary>
		public SidePanelViewModel(IDataService dataService, IFenvalixDialogService dialogService, IMediaService mediaService, IEventService eventService, IFamilyService familyService, IConfigService configService) {
			_DataService = dataService;
			_DialogService = dialogService;
			_MediaService = mediaService;
			_EventService = eventService;
			_FamilyService = familyService;
			_ConfigService = configService;
			_CurrentDocument = null;
			_eventItemsFresh = false;
			_familyItemsFresh = false;

			// The relation lookup is built only while _ParentChildRelationList is still null. Each
			// IndexedNameListItem becomes a pair of its ID, cast to int, and its Name, in list
			// order.
			if (_ParentChildRelationList == null) {
				ObservableCollection<IndexedNameListItem> pcRelations = _DataService.FamilyRelationshipList(false);
				_ParentChildRelationList = new KeyValuePair<int, string>[pcRelations.Count];
				for (int i = 0; i < pcRelations.Count; i++) {
					_ParentChildRelationList[i] = new KeyValuePair<int, string>((int)pcRelations[i].ID, pcRelations[i].Name);
				}
			}
			// Handlers are registered on Messenger.Default by message type. The plain string
			// registration hands any string message sent through that messenger to MsgMonitor.
			Messenger.Default.Register<ChangeSubjDocMessage>(this, ChangedSubjDocLink);
			Messenger.Default.Register<EditorDataLoadedMessage>(this, DocumentDataLoaded);
			Messenger.Default.Register<string>(this, MsgMonitor);
			Messenger.Default.Register<SubjectGridRowMapping>(this, ParticipantGridOrder);
			Messenger.Default.Register<ApplySourceDetailOverrideMessage>(this, ApplySourceDetailsOverride);
			// The DelegateCommand<object> commands receive the view's command parameter, but the
			// move CanExecute checks shown here ignore it and look only at the current selection.
			AutoGenEventsCommand = new DelegateCommand(ExecuteAutoGenEventsCommand, CanExecAutoGenEvtsCmd);
			OpenEventMemoPopupCommand = new DelegateCommand<object>(ExecuteEventOpenPopupCommand, CanEventOpenPopupCommand);
			AddEventCommand = new DelegateCommand(ExecutesAddEventCommand, CanExecAddEventCmd);
			DuplicateEventCommand = new DelegateCommand(ExecutesDuplicateEventCommand, CanExecDuplicateEventCmd);
			RemoveEventCommand = new DelegateCommand(ExecutesRemoveEventCommand, CanExecRemoveEventCmd);
			AddEventPersonCommand = new DelegateCommand(ExecutesAddEventPersonCommand, CanExecAddEventPersonCmd);
			RemoveEventPersonCommand = new DelegateCommand(ExecutesRemoveEventPersonCommand, CanExecRemoveEventPersonCmd);
			ManageEventPersonCommand = new DelegateCommand(ExecutesManageEventPersonCommand, CanExecManageEventPersonCmd);
			UpdateSubjectVitalEvents = new DelegateCommand(UpdateSubjectVitalEventsCommand, CanUpdateSubjVitalsCmd);
			AutoGenFamiliesCommand = new DelegateCommand(ExecuteAutoGenFamiliesCommand, CanExecAutoGenFamsCmd);
			OpenFamilyMemoPopupCommand = new DelegateCommand<object>(ExecuteFamilyOpenPopupCommand, CanFamilyOpenPopupCommand);
			AddFamilyCommand = new DelegateCommand(ExecutesAddFamilyCommand, CanExecAddFamilyCmd);
			RemoveFamilyCommand = new DelegateCommand(ExecutesRemoveFamilyCommand, CanExecRemoveFamilyCmd);
			AddFamilyMemberCommand = new DelegateCommand(ExecutesAddFamilyMemberCommand, CanExecAddFamilyMemberCmd);
			RemoveFamilyMemberCommand = new DelegateCommand(ExecutesRemoveFamilyMemberCommand, CanExecRemoveFamilyMemberCmd);
			ManageFamilyMembersCommand = new DelegateCommand(ExecutesManageFamilyMemberCommand, CanExecManageFamilyMemberCmd);
			MoveEvtPersonDownCommand = new DelegateCommand<object>(ExecutesEvtPersonDownCommand, CanExecEvtPersDownCmd);
			MoveEvtPersonUpCommand = new DelegateCommand<object>(ExecutesEvtPersonUpCommand, CanExecEvtPersUpCmd);
			MoveFamMemberDownCommand = new DelegateCommand<object>(ExecutesFamMemberDownCommand, CanExecFamMemDownCmd);
			MoveFamMemberUpCommand = new DelegateCommand<object>(ExecutesFamMemberUpCommand, CanExecFamMemUpCmd);
			MoveEventDownCommand = new DelegateCommand<object>(ExecutesEventDownCommand, CanExecEventDownCmd);
			MoveEventUpCommand = new DelegateCommand<object>(ExecutesEventUpCommand, CanExecEventUpCmd);
			MoveFamilyDownCommand = new DelegateCommand<object>(ExecutesFamilyDownCommand, CanExecFamilyDownCmd);
			MoveFamilyUpCommand = new DelegateCommand<object>(ExecutesFamilyUpCommand, CanExecFamilyUpCmd);
			ApplySourceDetailCommand = new DelegateCommand(ApplySourceDetails, CanApplySourceDetails);
			_DropListCollection = new ObservableCollection<List<string>>();
			_ConfigService = configService;
		}
		/// <summary>
		/// Enabled only once a positive line type has been chosen. ApplySourceDetails sets the type
		/// back to 0 after a run, which disables the command again.
		/// </summary>
		private bool CanApplySourceDetails() {
			return SelectedLineType > 0;
		}
		/// <summary>
		/// Walks the tree depth first from treeitem. A row is overwritten and counted in
		/// _LinesChangedAppliedTo only when its ExportTypeCode equals SelectedLineType and its text
		/// differs under a case-sensitive compare, so "census" against "Census" still counts as a
		/// change. Children are visited whether or not their parent matched.
		/// </summary>
		private void ApplyNewText(Fenvalix.DataService.Wrappers.TreeGridRecordVM treeitem) {
			if (treeitem.ExportTypeCode == SelectedLineType && string.Compare(treeitem.Column2Text,SelectedLineText,false) != 0) {
				treeitem.Column2Text = SelectedLineText;
				_LinesChangedAppliedTo++;
			}
			if( treeitem.Children != null && treeitem.Children.Count > 0 ) {
				foreach( Fenvalix.DataService.Wrappers.TreeGridRecordVM child in treeitem.Children ) {
					ApplyNewText(child);
				}
			}
		}
		/// <summary>
		/// Runs ApplyNewText over every top-level row of EventItemsSet and reports how many rows
		/// changed.
		/// </summary>
		private void ApplySourceDetails() {
			// The counter is reset first so the summary reports only this run.
			_LinesChangedAppliedTo = 0;
			if(SelectedLineType == 0) return;
			// A blank replacement text would wipe every row of the type, so the user must confirm,
			// with the second button as the default. Declining clears the type and leaves all rows
			// untouched.
			if (string.IsNullOrEmpty(SelectedLineText) && !_DialogService.ShowYesNoMessage("Selected line is blank. Continue to blank out all fields of this type?", "Empty Text Value", MessageBoxButtonDefault.Button2)){
				SelectedLineType = 0;
				return;
			}
			foreach (Fenvalix.DataService.Wrappers.TreeGridRecordVM treeitem in EventItemsSet) {
				ApplyNewText(treeitem);
			}
			MessageBox.Show($"The source detail value was updated {_LinesChangedAppliedTo} event participants.");
			// The type and text are cleared after the run, so the next apply needs a new
			// selection.
			SelectedLineType = 0;
			SelectedLineText = string.Empty;
		}
		/// <summary>
		/// Takes the type and text from the message and goes through the normal apply path, so the
		/// blank-text prompt and the summary box still appear.
		/// </summary>
		private void ApplySourceDetailsOverride(ApplySourceDetailOverrideMessage message) {
			SelectedLineType = message.DetailType;
			SelectedLineText = message.DetailText;
			ApplySourceDetails();
		}
		/// <summary>
		/// Enabled only when the event tree has at least one row.
		/// </summary>
		private bool CanUpdateSubjVitalsCmd() {
			return EventItemsSet != null && EventItemsSet.Count > 0;
		}
		/// <summary>
		/// Only broadcasts a string message. Whatever acts on "Update Subject Vital Events" is
		/// registered elsewhere for string messages.
		/// </summary>
		private void UpdateSubjectVitalEventsCommand() {
			Messenger.Default.Send("Update Subject Vital Events");
		}
		/// <summary>
		/// Keeps the subject grid's row mapping in _participantOrder for later use by this panel.
		/// </summary>
		private void ParticipantGridOrder(SubjectGridRowMapping mapping) {
			_participantOrder = mapping.RowMapping;
		}
		/// <summary>
		/// A family row can move down only when no command is running, exactly one row is selected,
		/// its Level is below 3, and its SequenceNo is below NumSiblings. Positions run from 1, so
		/// with 3 siblings the row at SequenceNo 3 is already last and stays disabled.
		/// </summary>
		private bool CanExecFamilyDownCmd(object arg) {
			if (_CommandInProgress) {
				return false;
			}
			if (SelectedFamily == null) {
				return false;
			}
			if (SelectedFamily.Level >= 3)
				return false;
			if (_selectedFamilys == null || _selectedFamilys.Count != 1) {
				return false;
			}
			return (SelectedFamily.SequenceNo < SelectedFamily.NumSiblings);
		}
		/// <summary>
		/// Asks the family service to move SelectedFamily one place down (false), then raises
		/// FamilyItemsSet so the bound tree redraws. The out row from the service is not used here.
		/// </summary>
		private void ExecutesFamilyDownCommand(object obj) {
			if (_CommandInProgress) {
				return;
			}
			// Setting the flag before UpdateCommands makes every listed CanExecute return false
			// while the move runs, which blocks a second click from starting another command.
			_CommandInProgress = true;
			UpdateCommands();
			try {
				_FamilyService.MoveFamily(SelectedFamily, false, out Fenvalix.DataService.Wrappers.TreeGridRecordVM foundPerson);
				RaisePropertyChanged(nameof(FamilyItemsSet));
			} catch (Exception ex) {
				// Errors are logged and shown to the user. Execution then falls through to the
				// same flag reset and command refresh as on success.
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while moving the family. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}
		/// <summary>
		/// Same checks as moving down, except the row must not be first: SequenceNo 1 cannot move
		/// up.
		/// </summary>
		private bool CanExecFamilyUpCmd(object arg) {
			if (_CommandInProgress) {
				return false;
			}
			if (SelectedFamily == null) {
				return false;
			}
			if (SelectedFamily.Level >= 3)
				return false;
			if (_selectedFamilys == null || _selectedFamilys.Count != 1) {
				return false;
			}
			return (SelectedFamily.SequenceNo > 1);
		}
		/// <summary>
		/// Same sequence as ExecutesFamilyDownCommand, with true asking the service to move the
		/// family up.
		/// </summary>
		private void ExecutesFamilyUpCommand(object obj) {
			if (_CommandInProgress) {
				return;
			}
			_CommandInProgress = true;
			UpdateCommands();
			try {
				_FamilyService.MoveFamily(SelectedFamily, true, out Fenvalix.DataService.Wrappers.TreeGridRecordVM foundPerson);
				RaisePropertyChanged(nameof(FamilyItemsSet));
			} catch (Exception ex) {
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while moving the family. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}
		/// <summary>
		/// Family members are the rows whose RecType is EventWrapper or EventWrapperWithData.
		/// Unlike whole families there is no Level limit, only a single selection and a SequenceNo
		/// above 1.
		/// </summary>
		private bool CanExecFamMemUpCmd(object obj) {
			if (_CommandInProgress) {
				return false;
			}
			if (SelectedFamily != null && (SelectedFamily.RecType == ETreeRecordType.EventWrapper || SelectedFamily.RecType == ETreeRecordType.EventWrapperWithData)) {
				if (_selectedFamilys != null && _selectedFamilys.Count == 1) {
					return SelectedFamily.SequenceNo > 1;
				}
			}
			return false;
		}
		/// <summary>
		/// Moves the selected member one place up within its family through MoveFamilyMember(true),
		/// then refreshes FamilyItemsSet.
		/// </summary>
		private void ExecutesFamMemberUpCommand(object obj) {
			if (_CommandInProgress) {
				return;
			}
			_CommandInProgress = true;
			UpdateCommands();
			try {
				_FamilyService.MoveFamilyMember(SelectedFamily, true, out Fenvalix.DataService.Wrappers.TreeGridRecordVM foundPerson);
				RaisePropertyChanged(nameof(FamilyItemsSet));
			} catch (Exception ex) {
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while moving the family member. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}
		/// <summary>
		/// Member rows only, single selection, and not already last among NumSiblings.
		/// </summary>
		private bool CanExecFamMemDownCmd(object obj) {
			if (_CommandInProgress) {
				return false;
			}
			if (SelectedFamily != null && (SelectedFamily.RecType == ETreeRecordType.EventWrapper || SelectedFamily.RecType == ETreeRecordType.EventWrapperWithData)) {
				if (_selectedFamilys != null && _selectedFamilys.Count == 1) {
					return (SelectedFamily.SequenceNo < SelectedFamily.NumSiblings);
				}
			}
			return false;
		}
		/// <summary>
		/// Same as moving a member up, but passes false to move it one place down.
		/// </summary>
		private void ExecutesFamMemberDownCommand(object obj) {
			if (_CommandInProgress) {
				return;
			}
			_CommandInProgress = true;
			UpdateCommands();
			try {
				_FamilyService.MoveFamilyMember(SelectedFamily, false, out Fenvalix.DataService.Wrappers.TreeGridRecordVM foundPerson);
				RaisePropertyChanged(nameof(FamilyItemsSet));
			} catch (Exception ex) {
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while moving the family member. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}

		/// <summary>
		/// Event rows use the same rules as families: Level below 3, exactly one selected,
		/// SequenceNo above 1.
		/// </summary>
		private bool CanExecEventUpCmd(object obj) {
			if (_CommandInProgress) {
				return false;
			}
			if (SelectedEvent == null) {
				return false;
			}
			if (SelectedEvent.Level >= 3)
				return false;
			if (_selectedEvents == null || _selectedEvents.Count != 1) {
				return false;
			}
			return (SelectedEvent.SequenceNo > 1);
		}
		/// <summary>
		/// Moves the selected event up with MoveEvent(true) and raises EventItemsSet.
		/// </summary>
		private void ExecutesEventUpCommand(object obj) {
			if (_CommandInProgress) {
				return;
			}
			_CommandInProgress = true;
			UpdateCommands();
			try {
				_EventService.MoveEvent(SelectedEvent, true, out Fenvalix.DataService.Wrappers.TreeGridRecordVM foundPerson);
				RaisePropertyChanged(nameof(EventItemsSet));
			} catch (Exception ex) {
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while moving the event. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}
		/// <summary>
		/// Enabled for a single selected event below Level 3 that is not yet last among its
		/// siblings.
		/// </summary>
		private bool CanExecEventDownCmd(object obj) {
			if (_CommandInProgress) {
				return false;
			}
			if (SelectedEvent == null) {
				return false;
			}
			if (SelectedEvent.Level >= 3)
				return false;
			if (_selectedEvents == null || _selectedEvents.Count != 1) {
				return false;
			}
			return (SelectedEvent.SequenceNo < SelectedEvent.NumSiblings);
		}
		private void ExecutesEventDownCommand(object obj) {
			if (_CommandInProgress) {
				return;
			}
			_CommandInProgress = true;
			UpdateCommands();
			try {
				_EventService.MoveEvent(SelectedEvent, false, out Fenvalix.DataService.Wrappers.TreeGridRecordVM foundPerson);
				RaisePropertyChanged(nameof(EventItemsSet));
			} catch (Exception ex) {
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while moving the event. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}
		/// <summary>
		/// Only rows of RecType Key count as participants here. A single selection that is not
		/// first is required.
		/// </summary>
		private bool CanExecEvtPersUpCmd(object obj) {
			if (_CommandInProgress) {
				return false;
			}
			if (SelectedEvent != null && (SelectedEvent.RecType == ETreeRecordType.Key || SelectedEvent.RecType == ETreeRecordType.Key)) {
				if (_selectedEvents != null && _selectedEvents.Count == 1) {
					return SelectedEvent.SequenceNo > 1;
				}
			}
			return false;
		}
		/// <summary>
		/// After the participant moves, the subject title of the event tree the participant belongs
		/// to is recalculated.
		/// </summary>
		private void ExecutesEvtPersonUpCommand(object obj) {
			if (_CommandInProgress) {
				return;
			}
			_CommandInProgress = true;
			UpdateCommands();
			Fenvalix.DataService.Wrappers.TreeGridRecordVM parent = null;
			try {
				_EventService.MoveParticipant(SelectedEvent, true, out Fenvalix.DataService.Wrappers.TreeGridRecordVM foundPerson);
				// Follows ParentRec from the selected row to the row that has no parent, which is
				// the tree's top row. UpdateSubjectTitle is called on that top row.
				parent = _selectedEvent;
				while( parent != null && parent.ParentRec != null ) {
					parent = parent.ParentRec;
				}
				if( parent != null ) {
					// The return value is inverted, so when UpdateSubjectTitle returns true the
					// event items are marked not fresh.
					_eventItemsFresh = !_EventService.UpdateSubjectTitle(parent);
				}
				RaisePropertyChanged(nameof(EventItemsSet));
				// Participant order affects the asserted event trees, so those views are told to
				// refresh.
				Messenger.Default.Send(new RefreshAssertedTreesMessage { TargetClass=EAssertedTargetClass.Events });
			} catch (Exception ex) {
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while moving the person. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}
		/// <summary>
		/// Same participant test as moving up, but the row must be below its last sibling position.
		/// </summary>
		private bool CanExecEvtPersDownCmd(object obj) {
			if (_CommandInProgress) {
				return false;
			}
			if (SelectedEvent != null && (SelectedEvent.RecType == ETreeRecordType.Key || SelectedEvent.RecType == ETreeRecordType.Key)) {
				if (_selectedEvents != null && _selectedEvents.Count == 1) {
					return (SelectedEvent.SequenceNo < SelectedEvent.NumSiblings);
				}
			}
			return false;
		}
		/// <summary>
		/// Mirror of ExecutesEvtPersonUpCommand with false for down. It also updates the top row's
		/// title, refreshes EventItemsSet and asks the asserted event trees to refresh.
		/// </summary>
		private void ExecutesEvtPersonDownCommand(object obj) {
			if (_CommandInProgress) {
				return;
			}
			_CommandInProgress = true;
			UpdateCommands();
			Fenvalix.DataService.Wrappers.TreeGridRecordVM parent = null;
			try {
				_EventService.MoveParticipant(SelectedEvent, false, out Fenvalix.DataService.Wrappers.TreeGridRecordVM foundPerson);
				parent = _selectedEvent;
				while( parent != null && parent.ParentRec != null ) {
					parent = parent.ParentRec;
				}
				if( parent != null ) {
					_eventItemsFresh = !_EventService.UpdateSubjectTitle(parent);
				}
				RaisePropertyChanged(nameof(EventItemsSet));
				Messenger.Default.Send(new RefreshAssertedTreesMessage { TargetClass = EAssertedTargetClass.Events });
			} catch (Exception ex) {
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while moving the person. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}

		/// <summary>
		/// Raises CanExecuteChanged on each listed command so the UI requeries its enabled state.
		/// ApplySourceDetailCommand and UpdateSubjectVitalEvents are not in this list.
		/// </summary>
		private void UpdateCommands() {
			AutoGenEventsCommand.RaiseCanExecuteChanged();
			AutoGenFamiliesCommand.RaiseCanExecuteChanged();
			OpenEventMemoPopupCommand.RaiseCanExecuteChanged();
			AddEventCommand.RaiseCanExecuteChanged();
			RemoveEventCommand.RaiseCanExecuteChanged();
			AddEventPersonCommand.RaiseCanExecuteChanged();
			DuplicateEventCommand.RaiseCanExecuteChanged();
			RemoveEventPersonCommand.RaiseCanExecuteChanged();
			ManageEventPersonCommand.RaiseCanExecuteChanged();
			OpenFamilyMemoPopupCommand.RaiseCanExecuteChanged();
			AddFamilyCommand.RaiseCanExecuteChanged();
			AddFamilyMemberCommand.RaiseCanExecuteChanged();
			RemoveFamilyCommand.RaiseCanExecuteChanged();
			RemoveFamilyMemberCommand.RaiseCanExecuteChanged();
			ManageFamilyMembersCommand.RaiseCanExecuteChanged();
			MoveEvtPersonDownCommand.RaiseCanExecuteChanged();
			MoveEvtPersonUpCommand.RaiseCanExecuteChanged();
			MoveFamMemberDownCommand.RaiseCanExecuteChanged();
			MoveFamMemberUpCommand.RaiseCanExecuteChanged();
			MoveEventDownCommand.RaiseCanExecuteChanged();
			MoveEventUpCommand.RaiseCanExecuteChanged();
			MoveFamilyDownCommand.RaiseCanExecuteChanged();
			MoveFamilyUpCommand.RaiseCanExecuteChanged();
		}
		/// <summary>
		/// Adding a family depends only on no other command running.
		/// </summary>
		private bool CanExecAddFamilyCmd() {
			if (_CommandInProgress) {
				return false;
			}
			return true;
		}
		/// <summary>
		/// Before the new family is created, the current document's subject content is saved. The
		/// new row is then selected through the backing field, so the SelectedFamily setter does
		/// not run, and the member manager opens for it. The manager is called while
		/// _CommandInProgress is still true.
		/// </summary>
		private void ExecutesAddFamilyCommand() {
			if (_CommandInProgress) {
				return;
			}
			_CommandInProgress = true;
			UpdateCommands();
			try {
				_DataService.UpdateDocSubjectsContent(_DataService.GetCurrentDocument());
				Fenvalix.DataService.Wrappers.TreeGridRecordVM newItem = _FamilyService.AddNewFamily(false);
				RaisePropertyChanged(nameof(FamilyItemsSet));
				_selectedFamily = newItem;
				DBUtils.DoEvents();
				ExecutesManageFamilyMemberCommand();
			} catch (Exception ex) {
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while adding a family. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}
		/// <summary>
		/// Enabled when at least one family exists. The selection is checked in the execute step
		/// instead.
		/// </summary>
		private bool CanExecRemoveFamilyCmd() {
			if (_CommandInProgress) {
				return false;                                                                                      
			}
			return (FamilyItemsSet != null && FamilyItemsSet.Count>0 );
		}
		/// <summary>
		/// Each selected row is climbed to its Level 1 ancestor and that family is collected once,
		/// so selecting two members of one family removes that family a single time. If any climb
		/// ends at null, nothing is removed.
		/// </summary>
		private void ExecutesRemoveFamilyCommand() {
			if (_CommandInProgress) {
				return;
			}
			_CommandInProgress = true;
			UpdateCommands();

			List<Fenvalix.DataService.Wrappers.TreeGridRecordVM> FamsRemoved = new List<Fenvalix.DataService.Wrappers.TreeGridRecordVM>();
			foreach( var treeItem in _selectedFamilys ) {
				Fenvalix.DataService.Wrappers.TreeGridRecordVM loopItem = (Fenvalix.DataService.Wrappers.TreeGridRecordVM)treeItem;

				while( loopItem != null && loopItem.Level > 1 ) { // find the top level in the tree.
					loopItem = loopItem.ParentRec;
				}
				if( loopItem == null ) {
					_CommandInProgress = false;
					UpdateCommands();
					return;
				}
				if( !FamsRemoved.Contains(loopItem)) {
					FamsRemoved.Add(loopItem);
				}
			}

			// nexti keeps the largest index any removed family had just before its own removal,
			// and is then stepped back if it points at or past the last remaining slot. With
			// families A, B, C, D, removing B gives index 1 against 3 remaining, so C at index 1
			// is selected. Removing D gives index 3, which becomes 2 and selects C. Removing the
			// only family gives -1, so nothing is selected.
			int nexti = -1;
			try {
				// The backing field is cleared directly, without the property setter, before any
				// family is removed.
				_selectedFamily = null; // remove selection.
				foreach( Fenvalix.DataService.Wrappers.TreeGridRecordVM FamRemove in FamsRemoved ) {
					nexti = Math.Max(nexti, FamilyItemsSet.IndexOf(FamRemove));
					_FamilyService.RemoveFamily(FamRemove);
				}
				if( nexti >= FamilyItemsSet.Count -1 ) {
					nexti--;
				}
				RaisePropertyChanged(nameof(FamilyItemsSet));
				if( nexti >= 0 ) {
					SelectedFamily = FamilyItemsSet[nexti];
				}
			} catch (Exception ex) {
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while removing a family. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}
		/// <summary>
		/// Enabled only for a single selected row of a member RecType.
		/// </summary>
		private bool CanExecRemoveFamilyMemberCmd() {
			if (_CommandInProgress) {
				return false;
			}
			if (_selectedFamily != null && (_selectedFamily.RecType == ETreeRecordType.EventWrapper ||_selectedFamily.RecType == ETreeRecordType.EventWrapperWithData)) {
				if (_selectedFamilys != null && _selectedFamilys.Count == 1) {
					return true;
				}
			}
			return false;
		}
		/// <summary>
		/// The member is kept in a local before SelectedFamily is cleared through its property, and
		/// the removal then uses that local.
		/// </summary>
		private void ExecutesRemoveFamilyMemberCommand() {
			if (_CommandInProgress) {
				return;
			}
			_CommandInProgress = true;
			UpdateCommands();
			try {
				Fenvalix.DataService.Wrappers.TreeGridRecordVM famMember = _selectedFamily;
				SelectedFamily = null;
				_FamilyService.RemoveFamilyMember(famMember);
				RaisePropertyChanged(nameof(FamilyItemsSet));
			} catch (Exception ex) {
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while removing a family member. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}

	}
}
