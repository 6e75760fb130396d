/*
 * Fills the research project, objective and task fields from the configured default options,
 * rejects a new project title that is blank or already in use, re-queries command availability,
 * measures text for font fitting, and releases the view model's subscriptions and references. Only
 * the four project values get a copy in the saved fields when defaults are loaded. The title check
 * expands tokens in the title and then compares the result against every existing project. Cleanup
 * removes five Messenger registrations, drops the window and grid references, and shuts down the
 * external data service.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Media;

using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.DataAccess;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    public partial class DataTransferMgrViewModel : FenvalixPanelViewModel
    {
        private void InitResearchFieldDefaults()
        {
            // Each field reads its default through its own call to GetOptions.
            ProjectTitle = _ConfigService.GetOptions().DefaultProjectTitle;
            ProjectPurpose = _ConfigService.GetOptions().DefaultProjectPurpose;
            ProjectDescription = _ConfigService.GetOptions().DefaultProjectDescription;
            ProjectComment = _ConfigService.GetOptions().DefaultProjectComment;

            // Save default settings
            _savedProjectTitle = ProjectTitle;
            _savedProjectPurpose = ProjectPurpose;
            _savedProjectDesc = ProjectDescription;
            _savedProjectComment = ProjectComment;

            // Objective and task fields take their defaults here, but unlike the project fields no
            // saved copies are kept.
            ObjectiveTitle = _ConfigService.GetOptions().DefaultObjectiveTitle;
            ObjectiveObjective = _ConfigService.GetOptions().DefaultObjectiveObjective;
            ObjectiveComment = _ConfigService.GetOptions().DefaultObjectiveComment;

            TaskTitle = _ConfigService.GetOptions().DefaultTaskTitle;
            TaskDescription = _ConfigService.GetOptions().DefaultTaskDescription;
            TaskComment = _ConfigService.GetOptions().DefaultTaskComment;
        }


        /// <summary>
        /// Returns true after showing a warning, both when the expanded title is blank and when it
        /// matches an existing one; false means no warning was shown.
        /// </summary>
        public bool IsDuplicateProjectTitle()
        {
            List<PROJECT> projectsList = _DataService.GetFenvalixEntitiesList<PROJECT>();
            // Tokens are expanded first, so the blank and duplicate checks see the resulting title
            // rather than the raw text with its tokens.
            string newProjTitleFilled = _ExtDataService.FillTokens(ProjectTitle, "");

            // The check runs only when a new project is being created and the project list loaded;
            // otherwise the method returns false.
            if (_ResearchImportParams.CreateNewProject && projectsList != null)
            {
                if (string.IsNullOrEmpty(newProjTitleFilled))
                {
                    _DialogService.ShowWarningMessage("The new project title is blank." + Environment.NewLine +
                                                       "Enter a title.", "Blank Project Title");
                    return true;
                }
                else
                {
                    foreach (var p in projectsList)
                    {
                        // String.Compare without options is culture-aware and case-sensitive, so
                        // "Smith Study" and "smith study" do not count as duplicates.
                        if (String.Compare(newProjTitleFilled, p.TITLE) == 0)
                        {
                            _DialogService.ShowWarningMessage("The new project title duplicates an existing one." + Environment.NewLine +
                                                                "Change the title.", "Duplicate Project Title");
                            return true;
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Asks each command to re-query CanExecute, so bound buttons enable or disable to match
        /// the current state.
        /// </summary>
        private void UpdateCommands()
        {
            LinkButtonCommand.RaiseCanExecuteChanged();
            AdvancedOptionsCommand.RaiseCanExecuteChanged();

            ShowRightDetailsCommand.RaiseCanExecuteChanged();
            DeleteRightItemCommand.RaiseCanExecuteChanged();

            ShowDetailsComparisonCommand.RaiseCanExecuteChanged();
            ShowLeftDetailsCommand.RaiseCanExecuteChanged();

            AdvancedOptionsCommand.RaiseCanExecuteChanged();

            OverwriteExistingCommand.RaiseCanExecuteChanged();
            KeepExistingCommand.RaiseCanExecuteChanged();
            EditSYNCIDCommand.RaiseCanExecuteChanged();

            SaveExternalLinksComand.RaiseCanExecuteChanged();
        }

        // For font size fitting
        // Typeface is filled in from user control
        public Size MeasureString(string candidate)
        {
            // Uses the Typeface, TypeFontSize and DpiScale currently set on the view model; the
            // black brush only fills a required constructor argument and does not affect the
            // measured size.
            FormattedText formattedText = new FormattedText(
                candidate,
                CultureInfo.CurrentCulture,
                FlowDirection.LeftToRight,
                Typeface,
                TypeFontSize,
                Brushes.Black,
                DpiScale);

            return new Size(formattedText.Width, formattedText.Height);
        }

        // Required to avoid memory leakss
        public void Cleanup()
        {
            // The GUID identifies which instance is being cleaned up when several exist.
            LogUtil.Log("DataTransferMgr: Cleanup of " + DTM_Guid.ToString(), ELogPriority.Information);

            // Unregister from Messenger 
            Messenger.Default.Unregister<TransferStatusMessage>(this, UpdateTransferStatus);

            // Each Unregister names the same message type and handler used for registration, so
            // only those subscriptions of this instance are removed.
            Messenger.Default.Unregister<TransferConflictMessage>(this, TransferConflictHandler);
            Messenger.Default.Unregister<BackupSvcResultMessage>(this, BackupOperationCompleted);
            Messenger.Default.Unregister<UpdateAdvanceOptionsMessage>(this, UpdateAdvancedOptions);
            Messenger.Default.Unregister<AdvancedOptionsMessage>(this, ShowAdvancedOptions);

            // Clearing these references lets the owner window and grid item sets be released.
            OwnerWindow = null;

            OtherGridItemsSet = null;
            FenvalixGridItemsSet = null;

            // Selections may never have been created, so they are cleared only when present.
            if (SelectedFenvalixGridItems != null)
                SelectedFenvalixGridItems.Clear();
            if (SelectedOtherGridItems != null)
                SelectedOtherGridItems.Clear();

            // The service is shut down and set to null, so a second Cleanup call skips this step.
            if (_ExtDataService != null)
            {
                _ExtDataService.Cleanup();
                _ExtDataService = null;
            }
        }
    }
}
