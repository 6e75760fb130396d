/*
 * Handles the subject editor's research-target commands: linking picked subjects to the selected
 * planning objective, removing and editing targets, and filtering rows. The commands share the
 * _CommandInProgress flag. Each sets it and calls UpdateCommands before working, so the Can
 * predicates return false, then clears it and refreshes afterwards. Adding opens a modal
 * SubjectSelectorView in ObjectiveSubject link mode. AddLinkSubject, which accepts only
 * AddLinkSubjectMessage in that mode, maps each subject's type to a target type and asks the data
 * service for a link. Editing maps the target type back to a subject type and sends an
 * EditRecordRequestMessage.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;

namespace Fenvalix.MainApp
{
    public partial class SubjectEditorViewModel : FenvalixPanelViewModel, IInfoGridViewModel
    {
        private void AddLinkSubject(AddLinkSubjectMessage msg)
        {
            // Messages for any other link mode are ignored, so they leave the objective's targets
            // unchanged.
            if (msg.LinkMode != ELinkMode.ObjectiveSubject)
            {
                return;
            }

            foreach (SubjListItemModel listItem in msg.SelectedGridItems)
            {
                // The item is cast to BaseListItemModel to read SUBJECTID and SUBJECTTYPE.
                var infoGridItem = (BaseListItemModel)listItem;

                // A fresh ID is taken per subject, so each link made from one message has its own.
                var newID = GetNewTargetID();
                var targetObject = infoGridItem.SUBJECTID;

                // Event is the default, so a SUBJECTTYPE not listed below still links as an Event
                // target; for example, Business maps to Organization and Building to Location.
                EResearchTargetType targetType = EResearchTargetType.Event;
                switch ((ESubjectType)infoGridItem.SUBJECTTYPE)
                {
                    case ESubjectType.Event:
                        targetType = EResearchTargetType.Event;
                        break;
                    case ESubjectType.Family:
                        targetType = EResearchTargetType.Family;
                        break;
                    case ESubjectType.Person:
                        targetType = EResearchTargetType.Person;
                        break;
                    case ESubjectType.Business:
                        targetType = EResearchTargetType.Organization;
                        break;
                    case ESubjectType.Building:
                        targetType = EResearchTargetType.Location;
                        break;
                }

                // With no objective selected, items are passed over without a message, and a null
                // result from the data service is not added.
                if (_selectedPlanningObjective != null)
                {
                    RESEARCHTARGETLINKVM m = _DataService.GetNewResearchTargetLink(newID, _selectedPlanningObjective, targetObject, targetType);
                    if (m != null)
                    {
                        _selectedPlanningObjective.ResearchTargets.Add(m);
                    }
                }

            }
            // Raised once after the whole loop rather than once per added link.
            RaisePropertyChanged("ResearchTargets");
        }

        private bool CanRemoveTargetCommand()
        {
            // Remove needs a selection and no other command running.
            return SelectedTarget != null && !_CommandInProgress;
        }

        private void ExecuteRemoveTargetCmd()
        {
            if (_CommandInProgress)
            {
                return;
            }

            // Set before the work and followed by UpdateCommands, so the Can predicates disable
            // the other commands until the flag is cleared.
            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                // Clearing the selection afterward makes CanRemoveTargetCommand and
                // CanEditTargetCommand return false until another target is picked.
                ResearchTargets.Remove(SelectedTarget);
                SelectedTarget = null;

                UpdateCommands();
            }
            catch (Exception ex)
            {
                // The exception is logged and shown; the flag is cleared again below for both the
                // success and the failure path.
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while removing an event or family. ",
                    "Contact Fenvalix support for assistance.", ex, true, null);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        private bool CanFilterRecords(RowFilterArgs arg)
        {
            // Row filtering is blocked while any command is running.
            return !_CommandInProgress;
        }

        // Execute the process for filtering rows
        public virtual void FilterRecords(RowFilterArgs args)
        {
            if (_FilterActive)
            {
                // Visibility comes from the item's IsFilterMatch; when no filter is active,
                // args.Visible is not touched.
                args.Visible = ((BaseListItemModel)args.Item).IsFilterMatch;
            }
        }

        private bool CanEditTargetCommand()
        {
            return SelectedTarget != null && !_CommandInProgress;
        }

        private void ExecuteEditTargetCmd()
        {
            if (_CommandInProgress)
            {
                return;
            }

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                long subjectType;
                // Reverses the subject-to-target mapping used in AddLinkSubject, e.g. Organization
                // becomes Business and Location becomes Building.
                switch (SelectedTarget.TARGETTYPE)
                {
                    case EResearchTargetType.Event:
                        subjectType = (long)ESubjectType.Event;
                        break;
                    case EResearchTargetType.Family:
                        subjectType = (long)ESubjectType.Family;
                        break;
                    case EResearchTargetType.Person:
                        subjectType = (long)ESubjectType.Person;
                        break;
                    case EResearchTargetType.Organization:
                        subjectType = (long)ESubjectType.Business;
                        break;
                    case EResearchTargetType.Location:
                        subjectType = (long)ESubjectType.Building;
                        break;
                    default:
                        // This return inside try skips the reset at the end of the method, so the
                        // flag and commands are restored here before leaving without sending
                        // anything.
                        _CommandInProgress = false;
                        UpdateCommands();
                        return;
                }

                // The edit request goes out on the default messenger as an existing Subject
                // record, identified by the target's TARGETID and the mapped subject type.
                Messenger.Default.Send(new EditRecordRequestMessage
                {
                    RecordClass = EOverlayScreenType.Subject,
                    RecordID = SelectedTarget.TARGETID,
                    RecordType = subjectType,
                    IsNewItem = false
                });
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while editing the event or family. ",
                    "Contact Fenvalix support for assistance.", ex, true, null);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        private bool CanAddTarget(EResearchTargetType arg)
        {
            return !_CommandInProgress;
        }

        private void ExecuteAddTargetCmd(EResearchTargetType targetType)
        {
            if (_CommandInProgress)
            {
                return;
            }

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                // Event needs no case because the default already matches it.
                var subjType = ESubjectType.Event;
                switch (targetType)
                {
                    case EResearchTargetType.Family:
                        subjType = ESubjectType.Family;
                        break;
                    case EResearchTargetType.Person:
                        subjType = ESubjectType.Person;
                        break;
                    case EResearchTargetType.Organization:
                        subjType = ESubjectType.Business;
                        break;
                    case EResearchTargetType.Location:
                        subjType = ESubjectType.Building;
                        break;
                }

                // The selector is owned by the main window. It receives _resetSelector and the
                // subject type, so it opens on the kind of subject the chosen target type needs.
                var selector = new SubjectSelectorView(ELinkMode.ObjectiveSubject, _resetSelector)
                    {
                        Owner = System.Windows.Application.Current.MainWindow,
                        SubjectType = subjType
                    };

                AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(selector, 0.3);

                // ShowDialog blocks until the selector closes; links are added through
                // AddLinkSubject, whose accepted mode is the one given to the selector here.
                bool result = selector.ShowDialog().GetValueOrDefault();
                selector.Close();

                // Cleared only after the dialog has run without an exception, so later openings
                // are passed false.
                _resetSelector = false;
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while linking the subject to the research objective. ",
                    "Contact Fenvalix support for assistance.", ex, true, null);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }
    }

}
