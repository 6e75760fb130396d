/*
 * Selects a copy-source subject document, reacts to selection and copy-mode messages from other
 * pages, and unlinks the selected subject documents. Both command handlers share the
 * _CommandInProgress guard: they set it, call UpdateCommands, do the work, then clear it and call
 * UpdateCommands again. Messages from other pages update _selectedSubject, which the copy-source
 * command prefers over its row argument.
 */
using System;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;
using System.Collections.Generic;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm.Native;
using System.Windows;
using DevExpress.Xpf.Grid;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
  public partial class GridStylePageViewModel : FenvalixPanelViewModel
  {
    #region Select Copy Source
    private bool CanExecuteSelectCopySource(object row)
    {
      return
          _selectedSubject != null ||
          row != null ||
          _CommandInProgress;
    }
    private void ExecuteSelectCopySource(object row)
    {
      if (_CommandInProgress)
        return; 

      _CommandInProgress = true;
      UpdateCommands();
      try
      {
        // A subject chosen through messages takes priority over the command's row parameter.
        if (_selectedSubject == null)
          SetCopySourceFlag(row);
        else
					SetCopySourceFlag(_selectedSubject);
      }
      catch (Exception e)
      {
        _CommandInProgress = false;
        LogUtil.LogException(e);
        DialogService.ShowExceptionMessage("An error occured while selecting copy source. ",
          "Contact Fenvalix support for assistance.", e);
      }
      // Reached after success and after a caught exception, so the commands are re-evaluated in
      // both cases.
      _CommandInProgress = false;
      UpdateCommands();
    }
    #endregion

    private void SyncSubjDocSelection(ChangeSubjDocMessage obj)
    {
			// Messages tagged with this page's own guid, or with no guid, leave the selection
			// unchanged.
			if (obj.PageGuid != null && obj.PageGuid != _GridStylePageVMGuid)
      {
        _selectedSubject = obj.CurrentSubjDocLink;
        RaisePropertyChanged("SelectedSubject");
      }
    }

    private void CopyModeChange(CopyModeChangeMessage obj)
    {
      _detailCopyMode = obj.CopyFields;
      // Re-applies the copy-source flag to the current subject so the new copy mode takes effect.
      SetCopySourceFlag(_selectedSubject);
    }

    private bool CanExecuteDeleteSubjectDoc()
    {
      // Sets the CanDeleteSubject property as a side effect, then returns its backing field.
      CanDeleteSubject = SelectedSubject != null && !_CommandInProgress;
			return _canDeleteSubject;
		}


    private void ExecuteDeleteSubjectDoc()
    {
      if (_CommandInProgress)
        return; 

      _CommandInProgress = true;
      UpdateCommands();
      try
      {
        // call DataService method to delete
        Messenger.Default.Send(new UserMessage()
        {
          Message = "Unlinking selected subjects.",
        });
        bool anyRemoved = false;

        // Walks from the last index down; with two selected rows it handles index 1, then index 0.
        for (int i = SelectedSubjects.Count - 1; i >= 0; i--)
        {
          anyRemoved = true;
          dynamic subj = SelectedSubjects[i];
          // Clears the row's COPYSOURCE flag before it is unlinked and removed from the grid data.
          subj["COPYSOURCE"] = false;
          _DataService.UnlinkSubjDocument(subj.LinkedIndex);
          ContentDataSet.Remove(subj);
        }
        if (ContentDataSet.Count == 0)
        {
          // An empty grid leaves no previous selection to restore.
          _prevSelectedItem = null;
        }

        // Refresh messages are sent only when at least one subject was unlinked.
        if (anyRemoved)
        {
          // refresh the assigned/asserted grid view if open, unselect/remove row that was just unlinked
          Messenger.Default.Send(new RefreshAssertedTreesMessage()
						{
							TargetClass = EAssertedTargetClass.Undefined,
            });
          Messenger.Default.Send(new RefreshAssertedTreesMessage()
						{
							TargetClass = EAssertedTargetClass.Undefined,
            });
        }
      }
      catch (Exception e)
      {
        _CommandInProgress = false;
        LogUtil.LogException(e);
        DialogService.ShowExceptionMessage(
          "An error occured while unlinking subject. ", "Contact Fenvalix support for assistance.", e);
      }
      _CommandInProgress = false;
      UpdateCommands();
    }
  }
}
