/*
 * Implements the copy and copy-source commands and the subject selection checks of the form info
 * view model. Both commands share the _CommandInProgress flag: each sets it, calls UpdateCommands,
 * does its work, then clears it and refreshes the commands again. Copying applies the row data and
 * then sends a LoadFormDetailsDataMessage to reload the details of the selected subject. The
 * monitor callbacks report to the caller whether the data service blocks a change of selection.
 */
using System;
using System.Windows;

using DevExpress.Mvvm;

using Fenvalix.Common;
using Fenvalix.DataService;

namespace Fenvalix.MainApp
{
    public partial class FormInfoViewModel : FenvalixPanelViewModel
    {
        private bool CanExecuteCopyAction()
        {
            // Copy needs two different subjects, the current and the previous selection, and no
            // other command running.
            return _selectedSubject != null
                   && _prevSelectedSubject != null
                   && _selectedSubject != _prevSelectedSubject
                   && _CommandInProgress == false;
        }

        private void ExecuteCopyAction()
        {
            if (_CommandInProgress == true)
            {
                return;
            }
            // Setting the flag before UpdateCommands lets the command checks see the running
            // command, and the early return above ignores a second call made meanwhile.
            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                ApplyRowDataCopy();

                // The reload targets the selected subject by its position in SubjectCollection, at
                // document level and in browsing mode.
                var loadMes = new LoadFormDetailsDataMessage
                {
                    DetailRecordIdx = SubjectCollection.IndexOf(_selectedSubject),
                    Level = ETemplateLevelType.Document,
                    EditorContext = EEditorContext.Browsing,
                    IsNew = _isNewMode
                };
                Messenger.Default.Send(loadMes);
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while copying data. ", "Contact Fenvalix support for assistance.", ex);
            }
            // This runs after both success and a caught exception, so the commands are re-enabled
            // either way.
            _CommandInProgress = false;
            UpdateCommands();

        }

        private bool CanExecuteSelectCopySource(object row)
        {
            return _selectedSubject != null
                   || row != null
                   || _CommandInProgress;
        }

        private void ExecuteSelectCopySource(object row)
        {

            if (_CommandInProgress == true)
            {
                return;
            }
            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                // A selected subject takes precedence over the row passed to the command.
                if (_selectedSubject == null)
                {
                    SetCopySourceFlag(row);
                }
                else
                {
                    SetCopySourceFlag(_selectedSubject);

                }
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while selecting copy source. ", "Contact Fenvalix support for assistance.", ex);
            }
            _CommandInProgress = false;
            UpdateCommands();

        }


        private void FieldDataChange(FormFieldChangeMessage obj)
        {
            if (obj.ResetAsCopySource == true)
            {
                SetCopySourceFlag(_selectedSubject);

            }
        }


        public bool AllowSelectionChange()
        {
            return _DataService.AllowSelectionChange(SelectedSubject, _CurrentViewType);
        }

        private void ActionSubjectChangeMonitor(Action<bool> obj)
        {
            // The callback receives true when the data service does not allow the selection to
            // change.
            obj(!AllowSelectionChange());
        }

        void ActionSubjectSaveMonitor(Action<bool> obj)
        {
            // A plain string message is sent before the same blocked-selection result is reported.
            Messenger.Default.Send("Update Subject Vital Events");
            obj(!AllowSelectionChange());
        }

    }
}
