/*
 * Handles the form-view toggle, subject unlinking and copy-mode messages for the data-entry form.
 * Both commands share the _CommandInProgress flag as a re-entry guard: each execute method sets
 * it, calls UpdateCommands so bound buttons re-query their can-execute state, and clears it and
 * refreshes again once the work or error handling ends.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Xpf.Printing;
using DevExpress.Mvvm;

namespace Fenvalix.MainApp
{
    //*****************************************************************************
    /// <summary>
    /// ViewModel for Main DataEntry form.  Manages views, subject search, and 
    /// updating of stat status bar
    /// </summary>
    public partial class FormInfoViewModel : FenvalixPanelViewModel
    {
        private void CopyModeChange(CopyModeChangeMessage obj)
        {
            // Store the new copy mode before recomputing the copy-source flag, so the current
            // subject is evaluated under the new setting.
            _detailCopyMode = obj.CopyFields;
            SetCopySourceFlag(_selectedSubject);
        }
        
        //*************************************************************************
        private bool CanExecuteChangeViewCommand()
        {
            // only check subject selected if switch to details form
            return _CurrentViewType == EFormViewTypes.DetailsForm || _selectedSubject != null && !_CommandInProgress;
        }

        //*************************************************************************
        private void ExecuteChangeViewCommand()
        {
            if (_CommandInProgress)
                return;
            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                if (_CurrentViewType == EFormViewTypes.DetailsForm)
                {
                    // change back to main div reasons don't require a subject name.
                    if (AllowSelectionChange() == false)
                    {
                        _CommandInProgress = false;
                        UpdateCommands();
                        return;  // don't do anything
                    }
                    Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "Returning to main Information Record form." });
                    // Navigate with the first supported view, then record the common form as the
                    // current view type.
                    SupportedViews[0].NavigateExecute();
                    CurrentViewType = EFormViewTypes.CommonForm;
                }
                else
                {
                    if (_selectedSubject != null)
                    {
                        // open div reasons form
                        OpenFormDetailsCommand.Execute(null);
                    }
                }
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while changing form display. ",
                    "Contact Fenvalix support for assistance.", ex);
            }

            // Execution continues here after the catch, so the guard is cleared and commands
            // refreshed on both success and failure.
            _CommandInProgress = false;
            UpdateCommands();  // update again to reset can execute
        }

        //*************************************************************************
        private bool CanExecuteUnlinkSubject()
        {
            return SelectedSubject != null && !_CommandInProgress;
        }

        //*************************************************************************
        private void ExecuteUnlinkSubject()
        {
            if (_CommandInProgress)
                return;
            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "Unlinking selected subjects." });
                
                // Walks from the last index down to 0, so if a removal also shortens
                // SelectedSubjects, the lower indexes still to be visited stay valid.
                for (int i = SelectedSubjects.Count - 1; i >= 0; i--)
                {
                    // LinkedIndex is bound at run time; a subject lacking it throws, which the
                    // catch below reports.
                    dynamic subj = SelectedSubjects[i];
                    _DataService.UnlinkSubjDocument(subj.LinkedIndex);
                    SubjectCollection.Remove(subj);
                    if (SubjectCollection.Count == 0)
                        _prevSelectedSubject = null;  // don't leave filings form
                }

            }
            catch (Exception ex)
            {
                // Subjects unlinked before a failure stay removed; only the rest of the loop is
                // skipped.
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while unlinking subject. ",
                "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();  // update again to reset can execute
        }

    }
}
