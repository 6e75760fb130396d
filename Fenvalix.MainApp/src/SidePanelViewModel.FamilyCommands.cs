/*
 * Implements the side panel's family commands: managing family members in a modal participant
 * dialog, opening a memo popup, auto-generating families, and deciding when event-person
 * management is allowed. Each execute method returns at once if its busy flag is set, sets it, and
 * calls UpdateCommands so bound commands re-query. It then works inside a try/catch that logs the
 * error and shows a dialog, and finally clears the flag and calls UpdateCommands again. After
 * families change, the tree is reloaded from _FamilyService and a RefreshAssertedTreesMessage for
 * Families is broadcast, with _familyItemsFresh true only between the reload and the broadcast.
 */
#region Using
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;


using System.Windows;

using DevExpress.Data.Filtering;
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Grid.TreeList;
using DevExpress.Xpf.Printing;
using DevExpress.Xpf.Dialogs;

using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;
#endregion // Using
namespace Fenvalix.MainApp
{
	/// <summary>
	/// Summary description for SidePanelViewModel.
	/// </summary>
	public partial class SidePanelViewModel : FenvalixPanelViewModel
	{
		#region Command Implementations
		private void ExecutesManageFamilyMemberCommand()
		{
			// This uses _CommandInProgress2 rather than _CommandInProgress, so
			// CanExecManageEventPersonCmd also reports false while this dialog is open.
			if (_CommandInProgress2)
				return;
			_CommandInProgress2 = true;
			UpdateCommands();

			try
			{
				_TargetATM = null;
				bool? dlgResult = null;
				if (_selectedFamily != null)
				{
					// Climbs ParentRec links to the root record, whose model's SourceObject
					// becomes _TargetATM; the as cast leaves it null for any other type.
					var parent = _selectedFamily;
					while (parent != null && parent.ParentRec != null) parent = parent.ParentRec;
					if (parent != null)
						_TargetATM = ((FamilyGridModel)parent.Model).SourceObject as AssertedTargetModelVM;
					// GetValueOrDefault below turns a missing descriptor into 0 before it is
					// passed to FindRoleText.
					long? roleInfoDesc = _CurrentDocument.GetContentInfoDesc(Constants.SUBJ_DOC_ROLE_INFOTYPECODE, true);
					long? relationInfoDesc = _CurrentDocument.GetContentInfoDesc(Constants.SUBJ_DOC_RELATION_INFOTYPECODE, true);
					foreach (dynamic itm in _Participants)
					{
						// For ACTUALNAME "Ann" and role text "Mother", ACTUALNAMEROLE becomes "Ann
						// (Mother)"; empty or whitespace role text leaves just "Ann".
						string roleText = FindRoleText(itm, roleInfoDesc.GetValueOrDefault(), relationInfoDesc.GetValueOrDefault());
						if(string.IsNullOrWhiteSpace(roleText))
							itm.Model.ACTUALNAMEROLE = itm.ACTUALNAME;
						else
							itm.Model.ACTUALNAMEROLE = itm.ACTUALNAME + (" (" + roleText + ")");
					}
					// This runs as a second pass, after every participant's display name has been
					// set.
					foreach (dynamic itm in _Participants)
						UpdateParentChildStatus(itm);
				}
				// Reordering runs whether or not a family was selected.
				ReorderParticipants();
				
				ParticipantManagerView pview = new ParticipantManagerView(EAssertedTargetClass.Families);
				pview.DataContext = this;
				pview.SupportingExportWindow = false;
				// The dialog is owned by the main window while shown, and ownership is released
				// once ShowDialog returns.
				pview.Owner = System.Windows.Application.Current.MainWindow;
				dlgResult = pview.ShowDialog();
				pview.Owner = null;
				// The tree is reloaded after the dialog closes, however it was closed.
				FamilyItemsSet = _FamilyService.GetFamilyTree(false, null, null);
				_familyItemsFresh = true;
				// Tests the tree just assigned through the FamilyItemsSet property; an empty result
				// is replaced by null.
				if (FamilyItemsSet.Count == 0)
				{
					FamilyItemsSet = null;
					_familyItemsFresh = false;
				}
				// _TargetATM is cleared here, so it holds a value only while the dialog is open.
				_TargetATM = null;
				Messenger.Default.Send<RefreshAssertedTreesMessage>(new RefreshAssertedTreesMessage { TargetClass = EAssertedTargetClass.Families });
				_familyItemsFresh = false;
			}
			catch (Exception ex)
			{
				// The flag is cleared again after the catch, so both paths leave the command
				// available.
				_CommandInProgress2 = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while managing families. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress2 = false;
			UpdateCommands();
		}

		private bool CanFamilyOpenPopupCommand(object arg)
		{
			if (_CommandInProgress) return false;
			return true;
		}

		private void ExecuteFamilyOpenPopupCommand(object obj)
		{
			if (_CommandInProgress)
				return;
			_CommandInProgress = true;
			UpdateCommands();

			try
			{
				EditMemoActionMessage editMemoMessage = new EditMemoActionMessage();
				editMemoMessage.ReturnElement = obj;
				editMemoMessage.PageNumber = -2; // sidepanel page number
				editMemoMessage.IsOpenSetting = true;
				editMemoMessage.PathName = "Column2Text";
				Messenger.Default.Send<EditMemoActionMessage>(editMemoMessage);
			}
			catch (Exception ex)
			{
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while opening a popup feature. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}

		/// <summary>
		/// Disabled while a command runs or when either the family or event service is missing.
		/// </summary>
		bool CanExecAutoGenFamsCmd()
		{
			if (_CommandInProgress)
				return false;
			if (_FamilyService == null)
				return false;
			if (_EventService == null)
				return false;
			return true;
		}

		private void ExecuteAutoGenFamiliesCommand()
		{
			if (_CommandInProgress)
				return;
			_CommandInProgress = true;
			UpdateCommands();

			try
			{
				// The returned count of newly created families decides which message is shown
				// below.
				int newFamilies = _FamilyService.UpdateDocDataModelFamilies();

				SelectedFamily = null;

				FamilyItemsSet = _FamilyService.GetFamilyTree(false, null, null);
				_familyItemsFresh = true;
				// An empty tree shows "No families"; a non-empty tree with zero new families shows
				// "No additional families". Only the last branch validates the families and
				// broadcasts a refresh.
				if (FamilyItemsSet.Count == 0)
				{
					_DialogService.ShowInfoMessage("No families could be identified." + Environment.NewLine +
						"Build families manually if you can identify them.", "No Families Found");
				}
				else if (newFamilies == 0)
				{
					_DialogService.ShowInfoMessage("No additional families could be identified." + Environment.NewLine +
						"Build families manually if you can identify them.", "No Families Found");
				}
				else
				{
					// A false result shows a warning that a family has too many parents, but the
					// refresh is still sent.
					if(!_FamilyService.CheckForMergedFamilies(FamilyItemsSet))
						_DialogService.ShowInfoMessage("Too many parents in the family have been identified." + Environment.NewLine +
							"Correct this family and build additional families manually if you can identify them.", "Invalid Families Need Correction");
					Messenger.Default.Send<RefreshAssertedTreesMessage>(new RefreshAssertedTreesMessage { TargetClass = EAssertedTargetClass.Families });
					_familyItemsFresh = false;
				}
			}
			catch (Exception ex)
			{
				_CommandInProgress = false;
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occured while autogenerating families. ", "Contact Fenvalix support for assistance.", ex, true);
			}
			_CommandInProgress = false;
			UpdateCommands();
		}

		/// <summary>
		/// Enabled only when _CommandInProgress2 is clear, _selectedEvent is set and exactly one
		/// event is selected.
		/// </summary>
		bool CanExecManageEventPersonCmd()
		{
			if (_CommandInProgress2)
				return false;
			if (_selectedEvents != null)
			{
				if (_selectedEvent != null && _selectedEvents.Count == 1)
					return true;
			}
			return false;
		}

		#endregion // Command Implementations
	}
}
