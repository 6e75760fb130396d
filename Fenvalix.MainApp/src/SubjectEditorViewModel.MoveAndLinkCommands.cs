/*
 * Implements the subject editor's commands for reordering family and event tree records, opening
 * memo popups, linking and unlinking the subject to documents or research objectives, deleting the
 * subject, and saving it before starting a new one. Each Execute method returns at once if
 * _CommandInProgress is set. Otherwise it sets the flag, calls UpdateCommands and does most of its
 * work inside a try block that logs and shows any exception. It then clears the flag and calls
 * UpdateCommands again. Every CanExecute method here returns false while the flag is set. Moves go
 * through _FamilyService or _EventService and then raise a change notification for the affected
 * item set, while link, delete and save work goes through _DataService, and cross-view updates are
 * sent through Messenger.Default as typed or string messages.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

using DevExpress.Mvvm;

namespace Fenvalix.MainApp
{
    public partial class SubjectEditorViewModel : FenvalixPanelViewModel, IInfoGridViewModel
    {
        /// <summary>
        /// Moves the selected family record one place up through _FamilyService, passing true for
        /// the upward direction, then raises FamilyItemsSet so views bound to the family tree
        /// re-read it.
        /// </summary>
        private void ExecutesFamilyUpCommand(object obj)
        {
            // The flag check turns a second invocation into a no-op while any command in this view
            // model is still running; UpdateCommands is called after every change of the flag,
            // here and at the end.
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                // Move family record up.
                TreeGridRecordVM   targetRecord = null;
                _FamilyService.MoveFamily(SelectedFamilyItem.TreeRecord, SelectedFamily, true, out targetRecord);
                RaisePropertyChanged("FamilyItemsSet");
            }
            catch (Exception ex)
            {
                // On failure the flag is cleared, the exception logged and shown, and control then
                // falls through to the same reset and UpdateCommands call as the success path.
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while moving the family. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }
        /// <summary>
        /// Enables an upward move only for a selected family record of either event-wrapper type
        /// that is not already first among its siblings: SequenceNo 1 gives false and SequenceNo 2
        /// gives true. A null selection or any other record type gives false.
        /// </summary>
        private bool CanExecFamMemUpCmd(object obj)
        {
            if (_CommandInProgress)
            { return false; }
            else
            {
                if (SelectedFamily != null)
                {
                    if (SelectedFamily.RecType == ETreeRecordType.EventWrapper || SelectedFamily.RecType == ETreeRecordType.EventWrapperWithData)
                    {
                        return SelectedFamily.SequenceNo > 1;
                    }
                }
                return false;
            }
        }
        /// <summary>
        /// Moves the selected family member one place earlier in its sibling sequence;
        /// MoveFamilyMember receives the selected item's tree record, the selected record and true
        /// for up.
        /// </summary>
        private void ExecutesFamMemberUpCommand(object obj)
        {
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                // Move Family member up in sequence.
                TreeGridRecordVM targetRecord = null;
                _FamilyService.MoveFamilyMember(SelectedFamilyItem.TreeRecord, 
                    SelectedFamily, 
                    true, 
                    out targetRecord);
                RaisePropertyChanged("FamilyItemsSet");
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while moving the family member. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// Mirror of the upward check, enabled while SequenceNo is below NumSiblings: with 3
        /// siblings, positions 1 and 2 may move down and position 3 may not.
        /// </summary>
        private bool CanExecFamMemDownCmd(object obj)
        {
            if (_CommandInProgress)
            { return false; }
            else
            {
                if (SelectedFamily != null)
                {
                    if (SelectedFamily.RecType == ETreeRecordType.EventWrapper || SelectedFamily.RecType == ETreeRecordType.EventWrapperWithData)
                    {
                        return SelectedFamily.SequenceNo < SelectedFamily.NumSiblings;
                    }
                }
                return false;
            }
        }
        /// <summary>
        /// Same flow as the upward member move, but it passes false so the member moves one place
        /// later.
        /// </summary>
        private void ExecutesFamMemberDownCommand(object obj)
        {
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                // Move Family member down in sequence.
                TreeGridRecordVM targetRecord = null;
                _FamilyService.MoveFamilyMember(SelectedFamilyItem.TreeRecord, SelectedFamily, false, out targetRecord);
                RaisePropertyChanged("FamilyItemsSet");
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while moving the family member. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }
        /// <summary>
        /// Event moves are allowed only for records with Level below 3 that are not first. For
        /// example, a level-2 event at SequenceNo 1 is refused and one at SequenceNo 2 is allowed,
        /// while any level-3 record is refused whatever its position.
        /// </summary>
        private bool CanExecEventUpCmd(object obj)
        {
            if (_CommandInProgress)
            { return false; }
            else
            {
                return (SelectedEvent != null && SelectedEvent.Level < 3 && SelectedEvent.SequenceNo > 1);

            }
        }
        /// <summary>
        /// Moves the selected event up through _EventService and raises EventItemsSet so the event
        /// tree bindings refresh.
        /// </summary>
        private void ExecutesEventUpCommand(object obj)
        {
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                // Move Event Item up. 
                TreeGridRecordVM targetRecord = null;
                _EventService.MoveEvent(SelectedEventItem.TreeRecord, SelectedEvent, true, out targetRecord);
                RaisePropertyChanged("EventItemsSet");
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while moving the event. ", "Contact Fenvalix support for assistance.", ex);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }
        /// <summary>
        /// The down check for events keeps the same Level below 3 limit and requires SequenceNo
        /// below NumSiblings, so the last sibling cannot move down.
        /// </summary>
        private bool CanExecEventDownCmd(object obj)
        {
            if (_CommandInProgress)
            { return false; }
            else
            {
                return (SelectedEvent != null && SelectedEvent.Level < 3 && SelectedEvent.SequenceNo < SelectedEvent.NumSiblings);
            }
        }
        /// <summary>
        /// Passes false to MoveEvent for the downward direction; otherwise it matches the upward
        /// event move.
        /// </summary>
        private void ExecutesEventDownCommand(object obj)
        {
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                // Move Event Item down.
                TreeGridRecordVM targetRecord = null;
                _EventService.MoveEvent(SelectedEventItem.TreeRecord, SelectedEvent, false, out targetRecord);
                RaisePropertyChanged("EventItemsSet");
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while moving the event. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }
        /// <summary>
        /// Participant moves require the selected event-tree record to have RecType Key and not be
        /// first among its siblings.
        /// </summary>
        private bool CanExecEvtPersUpCmd(object obj)
        {
            if (_CommandInProgress)
            { return false; }
            else
            {
                if (SelectedEvent != null)
                {
                    if (SelectedEvent.RecType == ETreeRecordType.Key || SelectedEvent.RecType == ETreeRecordType.Key)
                    {
                        return SelectedEvent.SequenceNo > 1;
                    }
                }
                return false;
            }
        }
        /// <summary>
        /// Moves the selected event participant up via MoveParticipant, then raises EventItemsSet.
        /// </summary>
        private void ExecutesEvtPersonUpCommand(object obj)
        {
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                // Move Event Participant record up.
                TreeGridRecordVM targetRecord = null;
                _EventService.MoveParticipant(SelectedEventItem.TreeRecord, SelectedEvent, true, out targetRecord);
                RaisePropertyChanged("EventItemsSet");
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while moving the person. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }
        /// <summary>
        /// Down check for participants: a Key record qualifies while its SequenceNo is below
        /// NumSiblings.
        /// </summary>
        private bool CanExecEvtPersDownCmd(object obj)
        {
            if (_CommandInProgress)
            { return false; }
            else
            {
                if (SelectedEvent != null)
                {
                    if (SelectedEvent.RecType == ETreeRecordType.Key || SelectedEvent.RecType == ETreeRecordType.Key)
                    {
                        return SelectedEvent.SequenceNo < SelectedEvent.NumSiblings;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Moves the selected participant down by passing false to MoveParticipant.
        /// </summary>
        private void ExecutesEvtPersonDownCommand(object obj)
        {
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                // Move Event Participant down.
                TreeGridRecordVM targetRecord = null;
                _EventService.MoveParticipant(SelectedEventItem.TreeRecord, SelectedEvent, false, out targetRecord);
                RaisePropertyChanged("EventItemsSet");
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while moving the person. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }       
        /// <summary>
        /// The popup commands are blocked only while another command is running.
        /// </summary>
        private bool CanEventOpenPopupCommand(object arg)
        {
            return !_CommandInProgress;
        }

        /// <summary>
        /// Asks for the memo editor for the event grid by sending an EditMemoActionMessage on the
        /// default messenger. The message carries the command parameter as ReturnElement,
        /// PageNumber -1, IsOpenSetting true and PathName Column2Text. The editing itself is done
        /// by whatever handles the message.
        /// </summary>
        private void ExecuteEventOpenPopupCommand(object obj)
        {
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                var msg1 = new EditMemoActionMessage() { ReturnElement = obj, PageNumber = -1, IsOpenSetting = true, PathName = "Column2Text" };
                Messenger.Default.Send(msg1);
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while editing event data. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }
        private bool CanFamilyOpenPopupCommand(object arg)
        {
            return !_CommandInProgress;
        }

        /// <summary>
        /// Sends the same memo request as the event popup, but with PageNumber -2 where the event
        /// popup uses -1. That is the only field in which the two messages differ.
        /// </summary>
        private void ExecuteFamilyOpenPopupCommand(object obj)
        {
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                var msg2 = new EditMemoActionMessage() { ReturnElement = obj, PageNumber = -2, IsOpenSetting = true, PathName = "Column2Text" };
                Messenger.Default.Send(msg2);
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured editing family data. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        private bool CanExecuteLinkDocSubj()
        {
            return !_CommandInProgress;
        }

        /// <summary>
        /// On the Planning tab this opens ObjectiveSelectorView; on every other tab it opens
        /// DocumentSelectorView in the subject context and gives it the current tab type. Either
        /// dialog is owned by the application's main window, placed via
        /// EnsureWindowIsVisibleWithAnimation with 0.3, and shown modally, so this method blocks
        /// until the user closes it.
        /// </summary>
        private void ExecuteLinkDocSubj()
        {
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                if (CurrentTabType == EChildListTabType.Planning)
                {
                    // _subjectUpdatedExternally is cleared before the dialog opens, in both
                    // branches.
                    _subjectUpdatedExternally = false;

                    ObjectiveSelectorView obj = new ObjectiveSelectorView();
                    obj.Owner = Application.Current.MainWindow;

                    AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(obj, 0.3);

                    bool? r = obj.ShowDialog();
                    obj.Close();
                }
                else
                {
                    EChildListTabType tabType = CurrentTabType;

                    _subjectUpdatedExternally = false;

                    DocumentSelectorView view = new DocumentSelectorView(EEditorContext.Subject);
                    view.Owner = Application.Current.MainWindow;
                    view.SubjTabType = CurrentTabType;

                    AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(view, 0.3);

                    bool? result = view.ShowDialog();

                    view.Owner = null;
                    view.Close();
                }
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while linking the subject to the document. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// Enables unlinking only when the tab named by _CurrentTabType has a selected item: each
        /// document tab checks its own selection and Planning checks SelectedPlanningItem.
        /// Checklist, Itinerary, Finances, Custom and any other value return false.
        /// </summary>
        private bool CanExecuteUnlinkDocSubj()
        {
            if(_CommandInProgress) { return false; }

            switch(_CurrentTabType)
            {
                case EChildListTabType.Censuses:
                    return SelectedCensusItem != null;

                case EChildListTabType.Directories:
                    return SelectedDirRegItem != null;

                case EChildListTabType.Civil:
                    return SelectedCivilItem != null;

                case EChildListTabType.Generic:
                    return SelectedGenericItem != null;

                case EChildListTabType.Communications:
                    return SelectedCommsItem != null;

                case EChildListTabType.Religious:
                    return SelectedReligiousItem != null;

                case EChildListTabType.Land:
                    return SelectedLandItem != null;

                case EChildListTabType.News:
                    return SelectedNewsItem != null;

                case EChildListTabType.Business:
                    return SelectedBusinessItem != null;

                case EChildListTabType.Historical:
                    return SelectedHistItem != null;

                case EChildListTabType.Images:
                    return SelectedImageItem != null;

                case EChildListTabType.Planning:
                    return SelectedPlanningItem != null;

                case EChildListTabType.Checklist:  
                case EChildListTabType.Itinerary:
                case EChildListTabType.Finances:
                case EChildListTabType.Custom:
                    return false;

                default:
                    return false;
            }
        }

        /// <summary>
        /// Dispatches on CurrentTabType. Each document tab unlinks its selected item from its list,
        /// clears the selection and raises a change for that list, while Planning removes the
        /// subject's research target link instead. Tabs not listed leave everything unchanged. A
        /// null selection would make UnlinkSubjDocDataModel throw when it reads the item, ending in
        /// the catch block, which is why the CanExecute check requires a selection.
        /// </summary>
        private void ExecuteUnlinkDocSubj() 
        { 
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                // A status UserMessage goes out before the work, and the same text is sent again
                // once the switch completes.
                var msg = new UserMessage() { Message = "Unlinking current subject from record.", };
                Messenger.Default.Send(msg);

                switch (CurrentTabType)
                {
                    case EChildListTabType.Generic:
                        UnlinkSubjDocDataModel(SelectedGenericItem, GenericListItems);
                        SelectedGenericItem = null;
                        RaisePropertyChanged("GenericListItems");
                        break;

                    case EChildListTabType.Communications:
                        UnlinkSubjDocDataModel(SelectedCommsItem, CommsListItems);
                        SelectedCommsItem = null;
                        RaisePropertyChanged("CommsListItems");
                        break;

                    case EChildListTabType.Censuses:
                        UnlinkSubjDocDataModel(SelectedCensusItem, CensusListItems);
                        SelectedCensusItem = null;
                        RaisePropertyChanged("CensusListItems");
                        break;

                    case EChildListTabType.Directories:
                        UnlinkSubjDocDataModel(SelectedDirRegItem, DirRegListItems);
                        SelectedDirRegItem = null;
                        RaisePropertyChanged("DirRegListItems");
                        break;

                    case EChildListTabType.Civil:
                        UnlinkSubjDocDataModel(SelectedCivilItem, CivilListItems);
                        SelectedCivilItem = null;
                        RaisePropertyChanged("CivilListItems");
                        break;

                    case EChildListTabType.Religious:
                        UnlinkSubjDocDataModel(SelectedReligiousItem, ReligiousListItems);
                        SelectedReligiousItem = null;
                        RaisePropertyChanged("ReligiousListItems");
                        break;

                    case EChildListTabType.Land:
                        UnlinkSubjDocDataModel(SelectedLandItem, LandListItems);
                        SelectedLandItem = null;
                        RaisePropertyChanged("LandListItems");
                        break;

                    case EChildListTabType.News:
                        UnlinkSubjDocDataModel(SelectedNewsItem, NewsListItems);
                        SelectedNewsItem = null;
                        RaisePropertyChanged("NewsListItems");
                        break;

                    case EChildListTabType.Business:
                        UnlinkSubjDocDataModel(SelectedBusinessItem, BusinessListItems);
                        SelectedBusinessItem = null;
                        RaisePropertyChanged("BusinessListItems");
                        break;

                    case EChildListTabType.Historical:
                        UnlinkSubjDocDataModel(SelectedHistItem, HistoricalListItems);
                        SelectedHistItem = null;
                        RaisePropertyChanged("HistoricalListItems");
                        break;

                    case EChildListTabType.Images:
                        UnlinkSubjDocDataModel(SelectedImageItem, ImageListItems);
                        SelectedImageItem = null;
                        RaisePropertyChanged("ImageListItems");
                        break;

                    case EChildListTabType.Planning:
                        {
                            // The research target type comes from the current subject's
                            // SUBJECTTYPE: CENSUS maps to Event, Generic to Unspecified, and any
                            // type not listed keeps the Unspecified default. Keep this mapping in
                            // step with AddLinkObjective, which derives the target type the same
                            // way.
                            SUBJECTVM subj = _DataService.GetCurrentSubject().SUBJECT;

                            EResearchTargetType targetType = EResearchTargetType.Unspecified;

                            switch ((ESubjectType)subj.SUBJECTTYPE)
                            {
                                case ESubjectType.Generic:
                                    targetType = EResearchTargetType.Unspecified;
                                    break;
                                case ESubjectType.Event:
                                    targetType = EResearchTargetType.Event;
                                    break;
                                case ESubjectType.Family:
                                    targetType = EResearchTargetType.Family;
                                    break;
                                case ESubjectType.CENSUS:
                                    targetType = EResearchTargetType.Event;
                                    break;
                                case ESubjectType.Building:
                                    targetType = EResearchTargetType.Building;
                                    break;
                                case ESubjectType.Person:
                                    targetType = EResearchTargetType.Person;
                                    break;
                                case ESubjectType.Business:
                                    targetType = EResearchTargetType.Business;
                                    break;
                                case ESubjectType.Ship:
                                    targetType = EResearchTargetType.Ship;
                                    break;
                                case ESubjectType.Artifact:
                                    targetType = EResearchTargetType.Artifact;
                                    break;
                            }

                            UnlinkSubjTarget(subj.SUBJECTID, targetType, ResearchTargets);
                            SelectedPlanningItem = null;
                            RaisePropertyChanged("ResearchTargets");
                        }
                        break;
                }

                msg = new UserMessage() { Message = "Unlinking current subject from record.", };
                Messenger.Default.Send(msg);
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while unlinking the subject from an Information Record. ", 
                    "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// Removes the first research target link whose TARGETID equals the subject ID and whose
        /// TARGETTYPE matches. The break stops the loop right after Remove, so the foreach never
        /// advances over the collection it has just changed. If nothing matches, nothing is
        /// removed, but the objectives refresh string is sent either way.
        /// </summary>
        private void UnlinkSubjTarget(long subjectID, EResearchTargetType targetType, ChangeTrackingCollection<RESEARCHTARGETLINKVM> researchTargets)
        {
            foreach (RESEARCHTARGETLINKVM target in researchTargets)
            {
                if((target.TARGETID == subjectID) && (target.TARGETTYPE == targetType))
                {
                    researchTargets.Remove(target);
                    break;
                }
            }
            Messenger.Default.Send<string>("REFRESH THE OBJECTIVES LIST");
        }

        /// <summary>
        /// Deletes the subject-document link in the data service first, then drops the item from
        /// the tab's list; a null SUBJECTID or DOCUMENTID is passed as 0. It then prunes child
        /// entries whose SUBJECT1ID equals the item's SUBJECTID from the event and family lists,
        /// saves the changed class, removes groups left empty, and finally recomputes tab weights.
        /// targetItem must be non-null.
        /// </summary>
        private void UnlinkSubjDocDataModel(SubjectDocDataModelVM targetItem, ChangeTrackingCollection<SubjectDocDataModelVM> targetList)
        {
            long subjDocID = targetItem.SUBJECTDOCUMENTID;
            long subjectID = targetItem.SUBJECTID.GetValueOrDefault();
            long docID = targetItem.DOCUMENTID.GetValueOrDefault();

            _DataService.DeleteSubjDocLink(docID, subjectID);
            targetList.Remove(targetItem);

            // See If this subject reference an event or family and remove its subject-doc link from the other collections.
            foreach (AssertedTargetModelVM eventObject in EventListItems.Reverse())
            {
                // Enumerable.Reverse buffers the list before yielding, so groups and children can
                // be removed inside these loops without disturbing the enumeration. Only groups
                // with a positive DOCUMENTID are examined; a null DOCUMENTID becomes 0 and is
                // skipped.
                long recordId = eventObject.DOCUMENTID.GetValueOrDefault();
                if (recordId > 0)
                {
                    foreach (AssertedTargetModelVM itemObject in eventObject.SubGroups.Reverse())
                    {
                        // This compares nullable IDs, so it matches equal values and also matches
                        // a null SUBJECT1ID when targetItem.SUBJECTID is null.
                        if (itemObject.SUBJECT1ID == targetItem.SUBJECTID)
                        { 
                            eventObject.SubGroups.Remove(itemObject);
                        }
                    }
                    // Events are saved for each examined group while EventListItems reports
                    // changes, before an emptied group is removed. Removing an empty group is
                    // followed by AcceptChanges on the list.
                    if (EventListItems.IsChanged)
                    {
                        _DataService.SaveCurrentSubject(EAssertedTargetClass.Events);
                    }
                    if (eventObject.SubGroups.Count == 0) 
                    { 
                        EventListItems.Remove(eventObject);
                        EventListItems.AcceptChanges();
                    }
                }
            }
            RaisePropertyChanged("EventListItems");

            foreach (AssertedTargetModelVM eventObject in FamilyListItems.Reverse())
            {
                // Family groups go through the same pruning as events, with the same positive
                // DOCUMENTID filter and nullable SUBJECT1ID match.
                long recordId = eventObject.DOCUMENTID.GetValueOrDefault();
                if (recordId > 0)
                {
                    foreach (AssertedTargetModelVM itemObject in eventObject.SubGroups.Reverse())
                    {
                        if (itemObject.SUBJECT1ID == targetItem.SUBJECTID)
                        {
                            eventObject.SubGroups.Remove(itemObject);
                        }
                    }
                    // Unlike the event loop, an emptied family group is removed before the
                    // IsChanged check, so the Families save runs after that removal; the later
                    // empty-group block is what calls AcceptChanges.
                    if (eventObject.SubGroups.Count == 0)
                    {
                        FamilyListItems.Remove(eventObject);
                    }
                    if (FamilyListItems.IsChanged)
                    {
                        _DataService.SaveCurrentSubject(EAssertedTargetClass.Families);
                    }
                    if (eventObject.SubGroups.Count == 0)
                    {
                        FamilyListItems.Remove(eventObject);
                        FamilyListItems.AcceptChanges();
                    }
                }
            }
            RaisePropertyChanged("FamilyListItems");

            // Tab weights are recomputed only after both lists have been pruned and saved.
            RefreshTabWeights();
        }

        private bool CanExecuteDeleteSubject()
        {
            return !_CommandInProgress;
        }

        /// <summary>
        /// Saves the column layout and announces the deletion. It deletes the subject from the data
        /// service only when CurrentSubjectId is positive, then marks the editor inactive and sends
        /// the close-window string. A subject with an id of 0 or below skips the delete, but the
        /// close request is still sent.
        /// </summary>
        private void ExecuteDeleteSubject()
        {
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                LogUtil.Log(string.Format("SubjectEditorViewModel {0}: Cancel Subject.", _SubjEditVMGuid.ToString()), 
                    ELogPriority.Information);
                SaveColumnDetails();

                var msg = new UserMessage() { Message = "Deleting the current subject.", };
                Messenger.Default.Send(msg);

                if (CurrentSubjectId > 0)
                {
                    _DataService.DeleteCurrentSubject();
                }

                _EditorActive = false;

                Messenger.Default.Send<string>("CLOSE SAVED SUBJECT WINDOW");
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while deleting the current subject. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }
        /// <summary>
        /// Requires an existing current subject wrapper that reports no errors, and no command
        /// running. Short-circuit || makes a null current subject give false before HasErrors is
        /// read.
        /// </summary>
        private bool CanExecuteNewSubject()
        {
            if (_DataService.GetCurrentSubject() == null || _CommandInProgress || _DataService.GetCurrentSubject().HasErrors)
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Validates and saves the current subject, closes its window, then asks for a blank
        /// subject of the same type. Validation errors stop it before anything is saved, and a
        /// failed save stops it before the new subject is requested.
        /// </summary>
        private void ExecuteNewSubject()
        {
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            UpdateCommands();
            
            LogUtil.Log(string.Format("SubjectEditorViewModel {0}: Save / Start new Subject.", _SubjEditVMGuid.ToString()), 
                ELogPriority.Information);
            // The request for a fresh subject is built before the save: RecordID -1 with IsNewItem
            // true, plus the current subject type and parent research objective. It is sent only
            // if the save path completes without an exception.
            EditRecordRequestMessage target = new EditRecordRequestMessage();
            target.RecordClass = EOverlayScreenType.Subject;
            target.RecordID = -1;
            target.RecordType = (int)CurrentSubjectType;
            target.ParentResearchObjective = ParentResearchObjectiveData;
            target.IsNewItem = true;

            // Validation is re-applied on SUBJECT before its HasErrors is read;
            // CanExecuteNewSubject looked at the wrapper's HasErrors instead.
            _DataService.GetCurrentSubject().SUBJECT.ReapplyValidation();

            try
            {
                if (_DataService.GetCurrentSubject().SUBJECT.HasErrors)
                {
                    Dictionary<string, List<string>> errors = _DataService.GetCurrentSubject().SUBJECT.Errors;
                    string prev = "";
                    foreach (string key in errors.Keys.ToList())
                    {
                        foreach (string val in errors[key])
                        {
                            // Each error text is shown as its own warning, skipping only a text
                            // equal to the one shown just before. For example, errors A:[x, x]
                            // show x once, while A:[x], B:[y], C:[x] show x twice.
                            if(prev != val)
                                _DialogService.ShowWarningMessage(val, "Invalid Subject Entry");

                            prev = val;
                        }
                    }

                    // With errors, nothing is saved and no new subject is requested; the flag is
                    // reset here because this return skips the reset at the end.
                    _CommandInProgress = false;
                    UpdateCommands();
                    return;
                }

                SaveColumnDetails();

                // Passes null rather than a specific EAssertedTargetClass to the same save call
                // that UnlinkSubjDocDataModel uses for each class.
                _DataService.SaveCurrentSubject(null);

                _EditorActive = false;

                Messenger.Default.Send<string>("CLOSE SAVED SUBJECT WINDOW");
            }
            catch (Exception ex)
            {
                // A failed save returns here, before the new-subject request is sent, so no new
                // subject is started.
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while saving the current subject. ", "Contact Fenvalix support for assistance.", ex);
                UpdateCommands();
                return;
            }

            // Now take care of creating a new subject object.
            try
            {
                // Sending the request is wrapped separately, so a failure here is reported as
                // failing to start a new subject after the save and the close message have already
                // gone out.
                Messenger.Default.Send(target);
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while starting a new subject. ", "Contact Fenvalix support for assistance.", ex);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// Links the current subject to each selected planning item's research objective via
        /// AddNewResearchTargetLink, deriving the target type from SUBJECTTYPE with unlisted types
        /// mapped to Unspecified. Every selected grid item is cast to PlanningListItemModel, so an
        /// item of any other type throws InvalidCastException. Items with a null or non-positive
        /// objective ID are skipped, and the objectives list refresh is requested once at the end.
        /// </summary>
        private void AddLinkObjective(AddLinkObjectiveMessage msg)
        {
            long subjectID = SubjectDataModel.SUBJECT.SUBJECTID;
            EResearchTargetType targetType;
            switch ((ESubjectType)SubjectDataModel.SUBJECT.SUBJECTTYPE)
            {
                case ESubjectType.Generic: targetType = EResearchTargetType.Unspecified; break;
                case ESubjectType.Event: targetType = EResearchTargetType.Event; break;
                case ESubjectType.Family: targetType = EResearchTargetType.Family; break;
                case ESubjectType.CENSUS: targetType = EResearchTargetType.Event; break;
                case ESubjectType.Building: targetType = EResearchTargetType.Building; break;
                case ESubjectType.Person: targetType = EResearchTargetType.Person; break;
                case ESubjectType.Business: targetType = EResearchTargetType.Business; break;
                case ESubjectType.Ship: targetType = EResearchTargetType.Ship; break;
                case ESubjectType.Artifact: targetType = EResearchTargetType.Artifact; break;
                default: targetType = EResearchTargetType.Unspecified; break;
            }

            foreach (object item in msg.SelectedGridItems)
            {
                long objectiveID = ((PlanningListItemModel)item).RESEARCHOBJECTIVEID.GetValueOrDefault();
                long projectID = ((PlanningListItemModel)item).PROJECTID;

                if (objectiveID > 0)
                {
                    _DataService.AddNewResearchTargetLink(objectiveID, subjectID, targetType);
                }
            }

            Messenger.Default.Send<string>("REFRESH THE OBJECTIVES LIST");
        }

        /// <summary>
        /// Finds the smallest RESEARCHTARGETID among ResearchTargets, starting from 0 and reading
        /// null as 0, and returns the absolute value of that minimum minus 1. For IDs 5, -2 and -7
        /// the minimum is -7 and the result is 8; with no targets or only positive IDs the minimum
        /// stays 0 and the result is 1.
        /// </summary>
        private long GetNewTargetID()
        {
            long minTargetID = 0;
            foreach (RESEARCHTARGETLINKVM target in ResearchTargets)
            {
                minTargetID = Math.Min(target.RESEARCHTARGETID.GetValueOrDefault(), minTargetID);
            }

            return Math.Abs(minTargetID - 1);
        }
    }
}
