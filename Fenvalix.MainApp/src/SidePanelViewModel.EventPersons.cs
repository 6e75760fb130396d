/*
 * Manages the participants of events in the side panel. The manage command climbs from the
 * selected event record to its root and keeps that root's target model in _TargetATM. It then
 * labels each participant with a role and shows a modal participant dialog bound to this view
 * model. Afterwards it reloads the event tree and broadcasts a refresh message.
 * UpdateParentChildStatus, GetATMStatus and ApplyManagementChanges read or edit _TargetATM's
 * SubGroups and do nothing while it is null. A separate command removes one selected participant
 * record.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Windows.Controls.Primitives;
using LineSeries2D = DevExpress.Xpf.Charts.LineSeries2D;


using DevExpress.Mvvm;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Printing;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
namespace Fenvalix.MainApp
{
    /// <summary>
    /// This class is the view model for the Side Panel. It is core to all features in the
    /// side panel, which are implemented in partial classes of this class.
    /// </summary>
    public partial class SidePanelViewModel : FenvalixPanelViewModel
    {
        #region Manage Event Persons

        /// <summary>
        /// _CommandInProgress2 blocks re-entry. It is set before the work and cleared on both the
        /// normal and the exception path, before UpdateCommands refreshes command state.
        /// </summary>
        private void ExecutesManageEventPersonCommand()  // manage persons in general
        {
            if (_CommandInProgress2)
                return;

            _CommandInProgress2 = true;
            UpdateCommands();
            TreeGridRecordVM x = null;
            try
            {
                // Cleared first, so the SubGroups helpers stay inactive when no event is selected
                // or the root's source object is not an AssertedTargetModelVM.
                _TargetATM = null;

                if (_selectedEvent != null)
                {
                    var mm = _selectedEvent.Children;
                    if (mm != null && mm.Count > 5)
                    {
                        var xx = mm[5].Children;
                    }

                    // Find the root item in this subtree:
                    x = _selectedEvent;
                    // Follows ParentRec links to the top of the subtree; a record two levels below
                    // its root climbs twice. x is kept for the title update after the dialog.
                    while (x != null && x.ParentRec != null)
                        x = x.ParentRec;

                    if (x != null)
                        _TargetATM = ((EventGridModel)x.Model).SourceObject as AssertedTargetModelVM;
                }

                // A null info descriptor becomes 0 through GetValueOrDefault when passed to
                // FindRoleText.
                long? roleInfoDesc = _CurrentDocument.GetContentInfoDesc(Constants.SUBJ_DOC_ROLE_INFOTYPECODE, true);

                long? relationInfoDesc = _CurrentDocument.GetContentInfoDesc(Constants.SUBJ_DOC_RELATION_INFOTYPECODE, true);

                foreach (dynamic person in _Participants)  // update roles for the individuals
                {
                    // Find the last non-blank role; if none, find the last non-blank title:

                    string name = FindRoleText(person, roleInfoDesc.GetValueOrDefault(), relationInfoDesc.GetValueOrDefault());

                    // With ACTUALNAME "X" and role text "Y", the label becomes "X (Y)"; a blank or
                    // whitespace role leaves just "X".
                    if (string.IsNullOrWhiteSpace(name))
                    {
                        person.Model.ACTUALNAMEROLE = person.ACTUALNAME;
                    }
                    else
                    {
                        person.Model.ACTUALNAMEROLE = person.ACTUALNAME + " (" + name + ")";
                    }
                }

                // Runs after every label is built and before the dialog that shows the
                // participants opens.
                ReorderParticipants();

                var mpv = new ParticipantManagerView(EAssertedTargetClass.Events)
                {
                    Owner = Application.Current.MainWindow,
                    DataContext = this
                };
                // ShowDialog blocks until the dialog closes; with DataContext set to this, the
                // dialog works against the same _Participants and _TargetATM.
                bool? ok = mpv.ShowDialog();

                mpv.Owner = null;

                EventItemsSet = _EventService.GetDocEventTree(false);
                // RefreshAssertedItemsTree skips its reload while this flag is true, so the tree
                // fetched just above is not fetched again during the message send.
                _eventItemsFresh = true;  // don't fetch EventItemsSet again during the refresh below.  it may be expensive.

                // If UpdateSubjectTitle returns true, the flag turns false so the refresh reloads
                // the tree with the new title.
                if (x != null)
                    _eventItemsFresh = !_EventService.UpdateSubjectTitle(x);

                RaisePropertyChanged("EventItemsSet");

                Messenger.Default.Send(new RefreshAssertedTreesMessage { TargetClass = EAssertedTargetClass.Events });

                 // Reset once the refresh message has been sent, so later refreshes fetch the tree
                 // again.
                 _eventItemsFresh = false;
            }
            catch( Exception e)
            {
                _CommandInProgress2 = false;
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while managing event participants. ", "Contact Fenvalix support for assistance.", e);

            }
            _CommandInProgress2 = false;
            UpdateCommands();
        }

        /// <summary>
        /// Copies PARENTCHILD from the first SubGroups entry whose SUBJECT1ID equals the subject's
        /// SubjectID. With no target model, a null ID or no match, the subject is left unchanged.
        /// </summary>
        public void UpdateParentChildStatus(dynamic subject)
        {
            if (_TargetATM != null && _TargetATM.SubGroups.Count > 0)
            {
                long? subjid = ((ExpandoVM)subject).SubjectID;
                if (subjid == null)
                    return;

                foreach( AssertedTargetModelVM atmvm in _TargetATM.SubGroups)
                {
                    if (atmvm.SUBJECT1ID == subjid)
                    {
                        ((ExpandoVM)subject).ParentChild = (int)atmvm.PARENTCHILD;
                        return;
                    }
                }
                return;
            }
            return;
        }

        /// <summary>
        /// True only when _TargetATM has SubGroups and one entry's SUBJECT1ID equals the subject's
        /// non-null SubjectID.
        /// </summary>
        public bool GetATMStatus(dynamic subject)
        {
            if (_TargetATM != null && _TargetATM.SubGroups.Count > 0)
            {
                long? subjid = ((ExpandoVM)subject).SubjectID;
                if (subjid == null)
                    return false;

                foreach (AssertedTargetModelVM atmvm in _TargetATM.SubGroups)
                {
                    if (atmvm.SUBJECT1ID == subjid)
                        return true;
                }
                return false;
            }
            return false;
        }
        /// <summary>
        /// Four cases: checked and found updates PARENTCHILD, unchecked and found removes the
        /// entry, checked and not found adds a member through the service for targetClass, and
        /// unchecked and not found does nothing.
        /// </summary>
        public void ApplyManagementChanges(dynamic subject, bool isChecked, EAssertedTargetClass targetClass )
        {
            if (_TargetATM != null && _TargetATM.SubGroups != null)
            {
                if (subject == null)
                    return;

                long? subjid = ((ExpandoVM)subject).SubjectID;
                // ParentChild holds the integer form of EParentChild; it is cast back both for
                // updates and for new family members.
                int checkboxpos = ((ExpandoVM)subject).ParentChild;
                bool found = false;

                foreach (AssertedTargetModelVM atmvm in _TargetATM.SubGroups)
                {
                    if (atmvm.SUBJECT1ID == subjid)
                    {
                        if (!isChecked)
                            _TargetATM.SubGroups.Remove(atmvm);
                        else
                        {
                            atmvm.PARENTCHILD = (EParentChild)checkboxpos;
                        }
                        found = true;
                        // Leaving the loop right after a Remove stops the foreach from enumerating
                        // a collection that has just changed.
                        break;
                    }
                }

                if (!found && isChecked)  // add to active list
                {
                    // The document's subjects content is updated before a new member is added, and
                    // the target model is marked user-definable.
                    _DataService.UpdateDocSubjectsContent(_DataService.GetCurrentDocument());   // make sure subjects table exists in the document
                    _TargetATM.IsUserdefineable = true;

                    switch (targetClass)
                    {
                        case EAssertedTargetClass.Events:
                            _EventService.AddEventParticipant(_TargetATM, subjid);
                            break;
                        case EAssertedTargetClass.Families:
                            _FamilyService.AddFamilyMember(_TargetATM, subjid, (EParentChild) checkboxpos);
                            break;
                        // Other target classes, such as Groups, add nothing.
                        default:
                            break;
                    }
                }
            }
        }
  
        #endregion


        /// <summary>
        /// Events and Families reload their tree unless their freshness flag is set, and both clear
        /// _TargetATM. Groups, Undefined and other values return without changes.
        /// </summary>
        public void RefreshAssertedItemsTree(EAssertedTargetClass targetClass)
        {
            switch (targetClass)
            {
                case EAssertedTargetClass.Events:
                    if (!_eventItemsFresh)
                        EventItemsSet = _EventService.GetDocEventTree(false);
                    _TargetATM = null;
                    break;
                case EAssertedTargetClass.Families:
                    if (!_familyItemsFresh)
                        FamilyItemsSet = _FamilyService.GetFamilyTree(false, null, null);
                    _TargetATM = null;
                    break;
                case EAssertedTargetClass.Groups:
                    return;
                case EAssertedTargetClass.Undefined:
                    return;
                default:
                    return;
            }

        }

        #region Remove Event Person

        /// <summary>
        /// Enabled only when no command is running, the selected record is a Key record and
        /// _selectedEvents holds exactly one item.
        /// </summary>
        bool CanExecRemoveEventPersonCmd()
        {
                if (_CommandInProgress)
                    return false;

                if (_selectedEvent == null)
                    return false;

                if (!( _selectedEvent.RecType == ETreeRecordType.Key || _selectedEvent.RecType == ETreeRecordType.Key ))
                    return false;

                if (_selectedEvents == null || _selectedEvents.Count == 0 || _selectedEvents.Count > 1)
                    return false;

                return true;
        }

        private void ExecutesRemoveEventPersonCommand()
        {
            if (_CommandInProgress)
                return;
            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                // The record is kept in a local because SelectedEvent is cleared before the
                // service removes it.
                var part = _selectedEvent;
                SelectedEvent = null;
                _EventService.RemoveEventParticipant(part);
                // The notification makes bindings re-read EventItemsSet after the removal.
                RaisePropertyChanged("EventItemsSet");
            }
            catch( Exception e)
            {
                _CommandInProgress = false;
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while removing an event participant. ", "Contact Fenvalix support for assistance.", e);

            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        #endregion
}
}
