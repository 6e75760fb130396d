namespace Fenvalix.MainApp.TemplateEditor
{
	using DevExpress.Mvvm;

	using System;
	using System.Windows;
	using DevExpress.Data;
	using System.Windows.Controls;

	using Fenvalix.DataAccess;
	using Fenvalix.Models;
	using Fenvalix.DataService;
	using Fenvalix.Common;
	using Fenvalix.DataService.Wrappers;

	/// <summary>
	/// View model for the event type and role lists; both models are loaded once in the constructor
	/// and kept until shutdown.
	/// </summary>
	public class EventsRolesViewModel : FenvalixPanelViewModel
	{
		private IDataService _DataService;
		IFenvalixDialogService _DialogService;

		//  Data
		#region  Data Model Related Members
		private EventTypesModelVM _EventTypesModel;
		public DelegateCommand SaveEventTypes { get; set; }
		public DelegateCommand CancelEventTypes { get; set; }

		private RolesModelVM _RolesModel;
		public DelegateCommand SaveRoles { get; set; }
		public DelegateCommand CancelRoles { get; set; }
		#endregion

		#region  Event Types Model Related Members
		public DelegateCommand DeleteEventType { get; set; }

		public EventTypesModelVM EventTypesModel
		{
			get
			{	// Get the bound value.
				return _EventTypesModel;
			}
			set
			{   // Set the bound value and call method that
				//  raises PropertyChanged"Event".
				_EventTypesModel = value;
				this.RaisePropertyChanged("EventTypesModel");
			}
		}
		/// <summary>
		/// Reads and writes through _EventTypesModel, so this throws if the model was never loaded.
		/// </summary>
		public ChangeTrackingCollection<EVENTTYPELOOKUPVM> EventTypesCollection
		{
			get
			{	// Get the bound value.
				return _EventTypesModel.EventTypes;
			}
			set
			{   // Set the bound value and call method that
				//  raises PropertyChanged"Event".
				_EventTypesModel.EventTypes = value;
				this.RaisePropertyChanged("EventTypesCollection");
			}
		}
		#endregion
		#region  Roles Model Related Members
		public DelegateCommand DeleteRole { get; set; }

		public RolesModelVM RolesModel
		{
			get
			{	// Get the bound value.
				return _RolesModel;
			}
			set
			{   // Set the bound value and call method that
				//  raises PropertyChanged"Event".
				_RolesModel = value;
				this.RaisePropertyChanged("RolesModel");
			}
		}
		/// <summary>
		/// Reads and writes through _RolesModel, so this throws if the model was never loaded.
		/// </summary>
		public ChangeTrackingCollection<ROLELOOKUPVM> RolesCollection
		{
			get
			{	// Get the bound value.
				return _RolesModel.Roles;
			}
			set
			{   // Set the bound value and call method that
				//  raises PropertyChanged"Event".
				_RolesModel.Roles = value;
				this.RaisePropertyChanged("RolesCollection");
			}
		}
		#endregion

		// Constructor
		public EventsRolesViewModel(IDataService dataService, IFenvalixDialogService dialogService)
		{
			// Preserve external references for delegated methods
			_DataService = dataService;
			_DialogService = dialogService;

			// Must run before the commands are built, because every CanExecute reads the loaded
			// collections.
			LoadData();

			SaveEventTypes = new DelegateCommand(ExecuteSaveEventTypes, CanSaveEventTypes, null);
			CancelEventTypes = new DelegateCommand(ExecuteCancelEventTypes, CanCancelEventTypes, null);
			SaveRoles = new DelegateCommand(ExecuteSaveRoles, CanSaveRoles, null);
			CancelRoles = new DelegateCommand(ExecuteCancelRoles, CanCancelRoles, null);
			DeleteEventType = new DelegateCommand(ExecuteDeleteEventType, CanDeleteEventType, null);
			DeleteRole = new DelegateCommand(ExecuteDeleteRole, CanDeleteRole, null);

			// Register for shutdown messages to check and close EventTypes table changes
			Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false,
				(Action<bool> nMsg) => { ShutdownActionMessageMonitor(nMsg); });

			// set to null to help track what the user selected in the lists
			_selectedEventType = null;
			_selectedRole = null;
		}

		private void LoadData()
		{
			_EventTypesModel = _DataService.GetEventTypes();
			_RolesModel = _DataService.GetRolesModel(0); 	// 0 = GetAll
		}

		//  Data Related Methods
		#region  Data Model Related methods
		private bool CanSaveEventTypes()
		{
			// Save and cancel are enabled only while the collection reports edits since the last
			// load or save.
			return (this.EventTypesCollection.IsChanged);
		}
		private void ExecuteSaveEventTypes()
		{
			_DataService.SaveEventTypes(_EventTypesModel);
		}
		private bool CanCancelEventTypes()
		{
			return (this.EventTypesCollection.IsChanged);
		}
		private void ExecuteCancelEventTypes()
		{
			EventTypesModel.RejectChanges();
		}
		private bool CanSaveRoles()
		{
			return (this.RolesCollection.IsChanged);
		}
		private void ExecuteSaveRoles()
		{
			_DataService.SaveRoles(_RolesModel);
		}
		private bool CanCancelRoles()
		{
			return (this.RolesCollection.IsChanged);
		}
		private void ExecuteCancelRoles()
		{
			RolesModel.RejectChanges();
		}
		#endregion

		#region  Event Types Tables Related Methods
		private bool CanDeleteEventType()
		{
			if (_selectedEventType != null)
				return true;

			return false;
		}

		private void ExecuteDeleteEventType()
		{
			// Removing from a change tracking collection marks it changed, which is what enables
			// save and cancel afterwards.
			this.EventTypesCollection.Remove(_selectedEventType);
		}
		#endregion

		#region  Roles Tables Related Methods
		private bool CanDeleteRole()
		{
			if (_selectedRole != null)
				return true;

			return false;
		}

		private void ExecuteDeleteRole()
		{
			this.RolesCollection.Remove(_selectedRole);
		}
		#endregion

		// invoke this method when data is changed to renable command availability
		private void InvalidateCommands()
		{
			SaveEventTypes.RaiseCanExecuteChanged();
			CancelEventTypes.RaiseCanExecuteChanged();
			SaveRoles.RaiseCanExecuteChanged();
			CancelRoles.RaiseCanExecuteChanged();
			DeleteEventType.RaiseCanExecuteChanged();
			DeleteRole.RaiseCanExecuteChanged();
		}

		#region  Bound Properties
		EVENTTYPELOOKUPVM _selectedEventType;
		// bound to the selected row in the grid showing EVENTTYPELOOKUP records; this property drives
		//  the initial/select display of the EventTypeEditor
		public object SelectedEventType
		{
			get
			{
				return _selectedEventType;
			}
			set
			{
				// A null value clears the selection; the delete command is refreshed only when
				// something was selected before.
				if (value != null)
				{
					// debug handling
					if (_selectedEventType != null)
					{
						EVENTTYPELOOKUPVM tempevent = (EVENTTYPELOOKUPVM)value;
						// Reselecting the same row returns early, so no PropertyChanged is raised
						// for it.
						if (_selectedEventType == tempevent)
							// raising PropertyChanged even here seems to be causing an infinite loop
							return;
					}
					else
					{   // nothing was selected before; refresh delete availability
						DeleteEventType.RaiseCanExecuteChanged();
					}
					// Values of any other type are ignored, leaving the previous selection in
					// place.
					if (value.GetType() == typeof(EVENTTYPELOOKUPVM))
						SetValue<EVENTTYPELOOKUPVM>(ref _selectedEventType, (EVENTTYPELOOKUPVM)value, "SelectedEventType");
				}
				else
				{
					if (_selectedEventType != null)
					{
						_selectedEventType = null;
						DeleteEventType.RaiseCanExecuteChanged();
					}
					else
						_selectedEventType = null;
				}
			}
		}
		ROLELOOKUPVM _selectedRole;
		// bound to the selected row in the grid showing ROLELOOKUP records; this property drives
		//  the initial/select display of the RoleEditor
		public object SelectedRole
		{
			get
			{
				return _selectedRole;
			}
			set
			{
				// A null value clears the selection; the delete command is refreshed only when
				// something was selected before.
				if (value != null)
				{
					// debug handling
					if (_selectedRole != null)
					{
						ROLELOOKUPVM temprole = (ROLELOOKUPVM)value;
						// Reselecting the same row returns early, so no PropertyChanged is raised
						// for it.
						if (_selectedRole == temprole)
							// raising PropertyChanged even here seems to be causing an infinite loop
							return;
					}
					else
					{   // nothing was selected before; refresh delete availability
						DeleteRole.RaiseCanExecuteChanged();
					}
					// Values of any other type are ignored, leaving the previous selection in
					// place.
					if (value.GetType() == typeof(ROLELOOKUPVM))
						SetValue<ROLELOOKUPVM>(ref _selectedRole, (ROLELOOKUPVM)value, "SelectedRole");
				}
				else
				{
					if (_selectedRole != null)
					{
						_selectedRole = null;
						DeleteRole.RaiseCanExecuteChanged();
					}
					else
						_selectedRole = null;
				}
			}
		}
		#endregion
		#region Record Factories
		public ROLELOOKUPVM NewRole()
		{
			// Id 0 is passed to the data service to obtain the record for a new row.
			return new ROLELOOKUPVM(_DataService.GetRole(0));
		}
		public EVENTTYPELOOKUPVM NewEventType()
		{
			return new EVENTTYPELOOKUPVM(_DataService.GetEventType(0));
		}
		#endregion

		// UAT reported that unsaved changes held in memory were being lost when closing the
		//  application... this method is used to snag cached data and save it when closing
		private bool CloseActiveEdit()
		{
			// During an unstable shutdown no dialog is shown and unsaved edits are left as they
			// are.
			if (ShutdownService.UnstableShutdownInProgress)
				// modal message box... can't prompt for save
				return true;

			// Event types are asked about first, then roles, one dialog per list with changes.
			if ((_EventTypesModel != null) && (_EventTypesModel.EventTypes.IsChanged))
			{
				if (_DialogService.ShowYesNoMessage("Do you want to save your changes to the Event Types?", "Unsaved changes in Event Type Editor", MessageBoxButtonDefault.Yes, null))
				{
					if (CanSaveEventTypes())
						ExecuteSaveEventTypes();
				}
				else
					ExecuteCancelEventTypes();
			}
			if ((_RolesModel != null) && (_RolesModel.Roles.IsChanged))
			{
				if (_DialogService.ShowYesNoMessage("Do you want to save your changes to the Roles?", "Unsaved changes in Role Editor", MessageBoxButtonDefault.Yes, null))
				{
					if (CanSaveRoles())
						ExecuteSaveRoles();
				}
				else
					ExecuteCancelRoles();
			}
			return true;
		}

		private void ShutdownActionMessageMonitor(Action<bool> nMsg)
		{
			// During an unstable shutdown the callback is never invoked.
			if (!ShutdownService.UnstableShutdownInProgress)
			{
				if (!CloseActiveEdit())
				{
					// not safe to shutdown due to unsaved edits
					nMsg(true);
				}
				else
				{
					nMsg(false);
				}
			}
		}

	}
}
