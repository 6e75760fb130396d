/*
 * Runs the side panel's event commands. Each Can* predicate gates a command on the shared
 * _CommandInProgress flag and on the current event and subject selection. Each Execute* method
 * sets that flag, calls UpdateCommands so all commands re-evaluate, hands the work to
 * _EventService, then clears the flag and calls UpdateCommands again. Results reach the view
 * through EventItemsSet change notifications and Messenger.Default messages, which refresh
 * asserted trees, announce a new event or open a memo editor. Failures are logged and shown
 * through _DialogService rather than rethrown. The lookup region fills a drop-down list from
 * participant fields chosen by an info-type code and keeps it sorted by name.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;

namespace Fenvalix.MainApp
{
	public partial class SidePanelViewModel : FenvalixPanelViewModel
	{
		private bool CanExecAddEventPersonCmd()
		{
			// Adding a participant needs a selected subject and exactly one selected event row;
			// with two events selected, Count is 2 and the command stays disabled.
			return !_CommandInProgress && _selectedEvent != null && (_selectedSubject != null) && _selectedEvents != null && _selectedEvents.Count == 1;
		}

		private void ExecutesAddEventPersonCommand()
		{
			if (_CommandInProgress)
			{
				return;
			}

			// Setting the flag before UpdateCommands makes every Can* predicate here return false,
			// so no second command can start while this one runs.
			_CommandInProgress = true;
			UpdateCommands();

			TreeGridRecordVM gridRecordVM = null;

			try
			{
				if (_selectedEvent != null)
				{
					gridRecordVM = _selectedEvent;

					// Climbs ParentRec links to the root row, so a participant row selected
					// beneath an event resolves to that event; the root's model carries the
					// asserted target the participant is added to.
					while (gridRecordVM != null && gridRecordVM.ParentRec != null)
					{
						gridRecordVM = gridRecordVM.ParentRec;
					}

					if (gridRecordVM != null)
					{
						_TargetATM = ((EventGridModel) gridRecordVM.Model).SourceObject as AssertedTargetModelVM;
					}
				}

				// The subject's SUBJECTID column is read as text and must parse as a 64-bit
				// integer; if it does not, no participant is added, but the refresh message below
				// is still sent.
				string selectedSubjectID = _selectedSubject[ "SUBJECTID" ].ToString();
				long iSubjectID = 0;

				// save any changes we might have made to the subject list
				_DataService.UpdateDocSubjectsContent(_DataService.GetCurrentDocument());
				if (Int64.TryParse(selectedSubjectID, out iSubjectID))
				{
					_TargetATM.IsUserdefineable = true;
					_EventService.AddEventParticipant(_TargetATM, iSubjectID);
					// Reloads the whole event tree from the service; _eventItemsFresh marks it as
					// just rebuilt, and a true result from UpdateSubjectTitle turns the mark off
					// again.
					EventItemsSet  = _EventService.GetDocEventTree();
					_eventItemsFresh = true;

					if (gridRecordVM != null)
					{
						_eventItemsFresh = !_EventService.UpdateSubjectTitle(gridRecordVM);
					}

					RaisePropertyChanged(nameof(EventItemsSet));
				}
				// Sends an Events-class refresh to any listener of RefreshAssertedTreesMessage;
				// _eventItemsFresh is cleared once Send returns, so it is only set while this
				// refresh is dispatched.
				var message = new RefreshAssertedTreesMessage { TargetClass = EAssertedTargetClass.Events};

				Messenger.Default.Send<RefreshAssertedTreesMessage>(message);
				
				
				_eventItemsFresh = false;
			}
			catch (Exception exc)
			{
				_CommandInProgress = false;
				LogUtil.LogException(exc);
				_DialogService.ShowExceptionMessage("An error occured while adding an event participant. ",
					"Contact Fenvalix support for assistance.", exc);
			}

			// Reached on both success and failure because the catch does not rethrow, so commands
			// are always re-enabled at the end.
			_CommandInProgress = false;
			UpdateCommands();
		}

		private bool CanExecRemoveEventCmd()
		{
			return !_CommandInProgress && _selectedEvent != null;
		}

		private void ExecutesRemoveEventCommand()
		{
			if (_CommandInProgress)
			{
				return;
			}

			_CommandInProgress = true;
			UpdateCommands();

			List<TreeGridRecordVM> recs = new List<TreeGridRecordVM>();
			// Each selected row is walked up to its level-1 ancestor so that selecting a
			// participant removes its whole event, and recs holds each event once even when
			// several of its rows are selected.
			foreach (var rec in _selectedEvents)
			{
				TreeGridRecordVM row = (TreeGridRecordVM)rec;
				while (row != null && row.Level > 1)
				{
					row = row.ParentRec;
				}
				// A row with no level-1 ancestor aborts the whole removal before anything is
				// deleted; _CommandInProgress is cleared and UpdateCommands is called on this
				// path.
				if (row == null) { _CommandInProgress = false; UpdateCommands(); return; } // if somehow the user selected a person and event row

				if (!recs.Contains(row))
				{
					recs.Add(row);
				}
			}
			int eventIndex = -1;

			try
			{
				// The backing field is cleared directly, without the SelectedEvent setter, before
				// any event is removed.
				_selectedEvent = null;
				foreach(TreeGridRecordVM row in recs)
				{
					// eventIndex ends as the highest position in EventItemsSet of any removed
					// event, read before each removal; a row not found gives -1 and leaves the
					// maximum unchanged.
					eventIndex = Math.Max(eventIndex, this.EventItemsSet.IndexOf(row));
					_EventService.RemoveEvent(row);
				}
				// Keeps the follow-up selection in range: with 5 events and the last (index 4)
				// removed, if the set then holds 4, 4 >= 3 moves the index to 3, the new last row;
				// an index of -1 selects nothing.
				if (eventIndex >= (EventItemsSet.Count - 1)) eventIndex--;

				RaisePropertyChanged(nameof(EventItemsSet));
				if (eventIndex >= 0)
					this.SelectedEvent = this.EventItemsSet[eventIndex];
			}
			catch (Exception exc)
			{
				_CommandInProgress = false;
				LogUtil.LogException(exc);
				_DialogService.ShowExceptionMessage("An error occured while removing an event. ",
					"Contact Fenvalix support for assistance.", exc);
			}

			_CommandInProgress = false;
			UpdateCommands();
		}

		private bool CanExecAddEventCmd()
		{
			return !_CommandInProgress;
		}

		private void ExecutesAddEventCommand()
		{
			if (_CommandInProgress)
			{
				return;
			}

			_CommandInProgress = true;
			UpdateCommands();

			try
			{
				// Event type names are fetched from the service once and cached in
				// _EventTypeFillList; later calls only re-raise the change notification.
				if (this._EventTypeFillList == null)
				{
					this._EventTypeFillList = new List<string>();
					foreach (IndexedNameListItem type in this._EventService.GetEventTypeList())
					{
						_EventTypeFillList.Add(type.Name);
					}
				}
				RaisePropertyChanged("EventTypeFillList");

				// The count before AddNewEvent is the index the new event takes when it is
				// appended; with 3 events the new one is expected at index 3.
				int index = this.EventItemsSet.Count;
				_EventService.AddNewEvent();

				// try to focus into the new event editor
				// our 'magic' messenger doesn't support targets in this case, in fact anyone can be listening
				// via the Messenger.Default (https://docs.devexpress.com/Prism/118424/general-features/messenger2)
				// since there will only be one control listening at this particular moment in time
				// this approach would be valid as not more than one focus command would be sent
				this.ForceFocusToEventEditor = this.EventItemsSet.Count > index;

				var message = new NewEventAddedMessage();
				// The record at that index is sent with NewEventAddedMessage to whichever listener
				// handles it.
				message.EventRecord = EventItemsSet[ index];

				Messenger.Default.Send<NewEventAddedMessage>(message);

				RaisePropertyChanged(nameof(EventItemsSet));
			}
			catch (Exception exc)
			{
				_CommandInProgress = false;
				LogUtil.LogException(exc);
				_DialogService.ShowExceptionMessage("An error occured while adding an event. ",
					"Contact Fenvalix support for assistance.", exc);
			}

			_CommandInProgress = false;
			UpdateCommands();
		}

		private bool CanExecDuplicateEventCmd()
		{
			if (_CommandInProgress)
				return false;
			if (_selectedEvent == null)
				return false;
			// Unlike adding a participant, a null _selectedEvents list does not block duplication;
			// only a non-null list holding other than one entry does.
			if (_selectedEvents != null && _selectedEvents.Count != 1) return false;
			return true;
		}

		/// <summary>
		/// "Duplicate" (new) Event
		/// </summary>
		private void ExecutesDuplicateEventCommand()
		{
			if (_CommandInProgress)
			{
				return;
			}

			_CommandInProgress = true;
			UpdateCommands();

			try
			{
				if (this._EventTypeFillList == null)
				{
					this._EventTypeFillList = new List<string>();
					foreach (IndexedNameListItem type in this._EventService.GetEventTypeList())
					{
						_EventTypeFillList.Add(type.Name);
					}
				}
				RaisePropertyChanged("EventTypeFillList");

				var eventRecord = _selectedEvent;

				// The selected event is duplicated through the service; the tree change is
				// announced only by the property notification, with no asserted-tree refresh
				// message.
				_EventService.DuplicateEvent(eventRecord);

				RaisePropertyChanged("EventItemsSet");
			}
			catch (Exception exc)
			{
				_CommandInProgress = false;
				LogUtil.LogException(exc);
				_DialogService.ShowExceptionMessage("An error occured while duplicating an event. ",
					"Contact Fenvalix support for assistance.", exc);
			}

			_CommandInProgress = false;
			UpdateCommands();
		}

		private bool CanEventOpenPopupCommand(object arg)
		{
			return !_CommandInProgress;
		}

		private void ExecuteEventOpenPopupCommand(object obj)
		{
			if (_CommandInProgress)
			{
				return;
			}

			_CommandInProgress = true;
			UpdateCommands();

			try
			{
				var message = new EditMemoActionMessage();

				// The command parameter travels as ReturnElement, together with the fixed page
				// number, open flag and path name set here, to whichever listener handles
				// EditMemoActionMessage.
				message.ReturnElement = obj;
				message.PageNumber = -1;
				message.IsOpenSetting = true;
				message.PathName = "Column2Text";
				Messenger.Default.Send<EditMemoActionMessage>(message);
			}
			catch (Exception exc)
			{
				_CommandInProgress = false;
				LogUtil.LogException(exc);
				_DialogService.ShowExceptionMessage("An error occured while opening an event popup. ",
					"Contact Fenvalix support for assistance.", exc);
			}

			_CommandInProgress = false;
			UpdateCommands();
		}

		private bool CanExecAutoGenEvtsCmd()
		{
			// Auto-generation needs the event service, a current document both cached here and
			// reported by _DataService, and at least one document subject.
			return !_CommandInProgress && _EventService != null && _CurrentDocument != null && _DataService.GetCurrentDocument() != null && _CurrentDocument.DocSubjects.Count > 0;
		}

		/// <summary>
		/// "Autogenerates" Events and reloads the event tree.
		/// </summary>
		private void ExecuteAutoGenEventsCommand()
		{
			if (_CommandInProgress)
			{
				return;
			}

			_CommandInProgress = true;
			UpdateCommands();

			try
			{
				// _EventService handles all event DocDataModel autogeneration
				_EventService.UpdateDocDataModelEvents();

				// The selection is cleared first so no row from the previous tree stays selected
				// once EventItemsSet is replaced by the rebuilt tree.
				SelectedEvent = null;
				EventItemsSet  = _EventService.GetDocEventTree();
				_eventItemsFresh = true;

				var message = new RefreshAssertedTreesMessage { TargetClass= EAssertedTargetClass.Events};
				Messenger.Default.Send(message);
				_eventItemsFresh = false;
			}
			catch (Exception exc)
			{
				_CommandInProgress = false;
				LogUtil.LogException(exc);
				_DialogService.ShowExceptionMessage("An error occured while autogenerating events. ",
					"Contact Fenvalix support for assistance.", exc);
			}

			_CommandInProgress = false;
			UpdateCommands();
		}

		private bool CanExecDisplayMediaCmd()
		{
			return !_CommandInProgress;
		}

		private void ExecutesPrimaryMediaCommand()
		{
			if (_CommandInProgress)
			{
				return;
			}

			_CommandInProgress = true;
			UpdateCommands();

			_CommandInProgress = false;
			UpdateCommands();
		}


		#region Lookup mechanism
		void UpdateLookupList(
			ObservableCollection<IndexedNameListItem> dropList,
			string value)
		{
			// Null or empty values are never added to the list.
			if (String.IsNullOrEmpty(value)) return;

			// An item with ID 0 is added only when no entry has exactly this Name; the comparison
			// is ordinal and case-sensitive, so "Smith" twice gives one entry but "smith" adds a
			// second.
			if (dropList.Where(p => p.Name == value).DefaultIfEmpty(null).First() == null)
			{
				var item = new IndexedNameListItem()
				{
					ID = 0,
					Name = value
				};
				dropList.Add(item);
			}
		}
		void UpdateLookupList(
			ObservableCollection<IndexedNameListItem> dropList,
			Int64 infoTypeCode)
		{
			// Participants are read as dynamic rows indexed by column name, and the info-type code
			// chooses which column is gathered; several codes share a column, such as surname and
			// business name both reading Name1, and a code not listed skips every row.
			foreach (dynamic info in this.Participants)
			{
				string aboutField;

				switch (infoTypeCode)
				{
					case Constants.SUBJ_DOC_SURNAME_INFOTYPECODE:	aboutField = "Name1"; break;
					case Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE:	aboutField = "Name2"; break;
					case Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE:	aboutField = "Name3"; break;
					case Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE:	aboutField = "Name4"; break;
					case Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE:	aboutField = "Name1"; break;
					case Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE:	aboutField = "Name2"; break;
					case Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE:	aboutField = "Name1"; break;
					case Constants.SUBJ_DOC_STREET_INFOTYPECODE:	aboutField = "Name3"; break;
					case Constants.SUBJ_DOC_FORMERLY_INFOTYPECODE:	aboutField = "Name4"; break;
					case Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE:	aboutField = "Name1"; break;
					case Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE:	aboutField = "Name2"; break;
					case Constants.SUBJ_DOC_SHIPCALLSIGN_INFOTYPECODE:	aboutField = "Name3"; break;
					case Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE:	aboutField = "Name4"; break;
					case Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE:	aboutField = "Name1"; break;
					case Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE:	aboutField = "Name2"; break;
					case Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE:	aboutField = "Name3"; break;
					case Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE:	aboutField = "Name4"; break;

					// place
					case Constants.PLACE_INFOTYPE_COUNTRY:	aboutField = "ADM0PLACE"; break;
					case Constants.PLACE_INFOTYPE_1STADMIN:	aboutField = "ADM1PLACE"; break;
					case Constants.PLACE_INFOTYPE_2NDADMIN:	aboutField = "ADM2PLACE"; break;
					case Constants.PLACE_INFOTYPE_PARISH:	aboutField = "ADM3PLACE"; break;
					case Constants.PLACE_INFOTYPE_TOWNSHIP:	aboutField = "ADM4PLACE"; break;
					case Constants.PLACE_INFOTYPE_LOCALITY:	aboutField = "ADM5PLACE"; break;

					default: continue;
					
				} // switch


				string value = info[aboutField];
				UpdateLookupList(dropList, value);
			}

			// sort the list
			var sortedItems = dropList.OrderBy(p => p.Name).ToList();
			dropList.Clear();
			foreach (var sortedItem in sortedItems)
			{
				dropList.Add(sortedItem);
			}
		}
		#endregion
	} 
}
