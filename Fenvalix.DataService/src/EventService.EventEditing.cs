/*
 * Maintains a document's list of events and the tree of grid rows that displays it. It builds
 * vital birth, death and marriage events for a subject, merges candidate events into the document
 * with prompts about duplicates, and adds, duplicates, removes and reorders events and their
 * participants. Most public methods load the current document, and sometimes the current subject,
 * into the shared _DocDataVM and _SubjDataVM fields, work through helpers that read those fields,
 * and on their normal path set them back to null before returning. Changes to _DocDataVM.Events or
 * to an event's SubGroups are mirrored in the Events row collection, and sequence numbers are
 * restamped after moves and removals. Messenger registrations made in the constructor route
 * side-panel edit state and person status messages to this service.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Windows;

namespace Fenvalix.DataService
{
    public partial class EventService : IEventService
    {
        /// <summary>
        /// Whether the event-type side panel on the event-info cover screen is editable; starts
        /// true and is changed only by SidePanelATMStatusChange.
        /// </summary>
        private bool _eventATMsEditable=true;

        /// <summary>
        /// A new identifier for each service instance, set in the constructor and returned by
        /// GetGuid, so callers can tell instances apart.
        /// </summary>
        public Guid EventSvcGuid { get; set; }
        public List<Wrappers.AssertedTargetModelVM> WorkingEvents { get; set; }
        /// <summary>
        /// Filled by BuildInternalEvents and merged into the document by UpdateDocDataModelEvents;
        /// VitalEventCheck clears it but returns its own results in a separate list.
        /// </summary>
        public List<Wrappers.AssertedTargetModelVM> CandidateEvents { get; set; }
        /// <summary>
        /// Top-level event rows of the tree. CleanEvents replaces this with a new empty collection
        /// rather than clearing it, so anyone holding the old reference keeps the old rows.
        /// </summary>
        public ObservableCollection<Wrappers.TreeGridRecordVM> Events { get; set; }
        /// <summary>
        /// Set by VitalEventCheck to a content directory built for the subject it checks.
        /// </summary>
        public DocContentDir ContentDir { get; set; }
        /// <summary>
        /// When true, UpdateDocDataModelEvents skips the cancel-remaining prompt and takes the No
        /// branch.
        /// </summary>
        public bool SilentMode { get; set; }

        public EventService(IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService,
            IDataService dataService)
        {
            // The collections are created here so they are non-null from construction, and the
            // indexed event-type list is prepared before any message handler is registered.
            EventSvcGuid = Guid.NewGuid();
            _dialogService = dialogService;
            _configService = configService;
            _mediaService = mediaService;
            _dataService = dataService;
            WorkingEvents = new List<Wrappers.AssertedTargetModelVM>();
            CandidateEvents = new List<Wrappers.AssertedTargetModelVM>();
            Events = new ObservableCollection<Wrappers.TreeGridRecordVM>();

            SetupIndexedEventTypeList();
            // Cleanup unregisters the person status handler registered here.
            Messenger.Default.Register<ExportPersonStatusMessage>(this, PersonStatusChange);
            Messenger.Default.Register<SidePanelEditStatusMessage>(this, SidePanelATMStatusChange);
        }

        /// <summary>
        /// Only flags an existing ContentDir; if VitalEventCheck has not built one yet, nothing
        /// happens.
        /// </summary>
        public void ResetContentDir()
        {
            if(ContentDir != null)
            {
                ContentDir.NeedsReset = true; 
            }
        }
        public void SetSilentMode(bool silentMode)
        {
            this.SilentMode = silentMode;
        }

        /// <summary>
        /// Reacts only to the event-info cover screen with event-type targets; messages from other
        /// screens or target classes leave the flag unchanged.
        /// </summary>
        private void SidePanelATMStatusChange(SidePanelEditStatusMessage obj)
        {
            if (obj.ScreenType == EClzScreenTypes.EventInfoAsCover && obj.AssertedTargetClass==EAssertedTargetClass.EVENTTYPE)
            {
                _eventATMsEditable = obj.InEditableState;
            }
        }

        public Guid GetGuid()
        {
            return EventSvcGuid;
        }
        /// <summary>
        /// Merges CandidateEvents, freshly built by BuildInternalEvents, into the current
        /// document's Events. A candidate that EventInUse matches to an existing event goes to
        /// AskEventOverride, which either copies the candidate over the match or appends it;
        /// unmatched candidates are appended directly. AskEventOverride also sets editingFirst,
        /// which changes how the next duplicate is handled.
        /// </summary>
        public void UpdateDocDataModelEvents(bool vitalOnly = false)
        {
            _DocDataVM = _dataService.GetCurrentDocument();
            BuildInternalEvents(vitalOnly);
            bool editingFirst = false;
            for (int i = 0; i < CandidateEvents.Count; i++)
            {
                long? matchIndx;
                if (EventInUse(i, out matchIndx))
                {
                    if (!editingFirst)
                    {
                        bool replaceFlag;
                        // matchIndx is the position in _DocDataVM.Events of the existing event
                        // that EventInUse matched. When AskEventOverride returns false, the
                        // candidate is neither copied nor added.
                        if (AskEventOverride(CandidateEvents[i], _DocDataVM.Events[(int)matchIndx.GetValueOrDefault()], out replaceFlag, out editingFirst))
                        {
                            if (replaceFlag)
                            {
                                _DocDataVM.Events[(int)matchIndx.GetValueOrDefault()].CopyATM(CandidateEvents[i]); 
                            }
                            else
                            {
                                _DocDataVM.Events.Add(CandidateEvents[i]);
                            }
                        }
                    }
                    else if (editingFirst && !UseSameOverrideForAll)
                    {
                        // The duplicate at index i is not merged on this path. For example, with
                        // candidates A, B and C all duplicates, A is asked about and sets
                        // editingFirst. At B the user is offered the chance to cancel the rest:
                        // Yes sets UseSameOverrideForAll, so C is passed over too, while No clears
                        // editingFirst, so C gets its own prompt.
                        if (CandidateEvents.Count > i)
                        {
                            if (!SilentMode && _dialogService.ShowYesNoMessage("Cancel all remaining possible duplicates?",
                               "Event Cancelled", MessageBoxButtonDefault.No, null))
                            {
                                UseSameOverrideForAll = true;
                            }
                            else
                            {
                                editingFirst = false;
                            }
                        }
                    }
                }
                else
                {
                    _DocDataVM.Events.Add(CandidateEvents[i]);
                }
            }
        }
        /// <summary>
        /// Counts the entries whose TargetTypeCode equals eventTypeCode, and counts a null list as
        /// zero; for example, codes A, B, A with eventTypeCode A give 2.
        /// </summary>
        private int GetEventCount(long eventTypeCode, List<Wrappers.AssertedTargetModelVM> BMDEventList)
        {
            if (BMDEventList == null)
                return 0;

            int count = 0;
            foreach (Wrappers.AssertedTargetModelVM assertedATM in BMDEventList)
            {
                if (assertedATM.TargetTypeCode == eventTypeCode)
                {
                    count++;
                }
            }
            return count;
        }
        /// <summary>
        /// Builds vital events for one subject from the current document's content without adding
        /// them to the document. The document's own event type decides which builders run and in
        /// what order, and each fallback builder is tried only when the one before it found
        /// nothing. Returns an empty list when no document is current, when the subject is not
        /// among DocSubjects, or when the template group's class is Org.
        /// </summary>
        public List<Wrappers.AssertedTargetModelVM> VitalEventCheck(long subjectID)
        {
            List<Wrappers.AssertedTargetModelVM> VitalEvents = new List<Wrappers.AssertedTargetModelVM>();
            _DocDataVM = _dataService.GetCurrentDocument();

            // Leftover candidates from an earlier merge are dropped even though this method
            // returns its results in VitalEvents.
            if (CandidateEvents == null)
                CandidateEvents = new List<Wrappers.AssertedTargetModelVM>();
            else
                CandidateEvents.Clear();
            if (_DocDataVM == null)
            {
                LogUtil.Log("EventService: Attempt made to build internal list of events without designating DocumentDataModel.",
                    ELogPriority.Information);
                return VitalEvents;
            }
            _dataService.UpdateDocSubjectsContent(_DocDataVM);
            _CurrentTemplate = _dataService.GetCurrentTemplate();
            // A template with no TEMPLATEGROUPCODE looks up group 0; this group's GROUPCLASS
            // drives the Org exit below.
            _CurrentTemplateGroup = _dataService.GetTemplateGroup(_CurrentTemplate.TEMPLATEGROUPCODE.GetValueOrDefault(), 0);
            bool hasPrimaryField = _dataService.GetTemplateHasPrimaryField();
            ETemplateGroupClass TGClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;

            Wrappers.DocumentSubjectModelVM docSubjVM = null;
            // The first DocSubject with a matching SUBJECTID is used.
            foreach (var thisDS in _DocDataVM.DocSubjects)
            {
                if (thisDS.Subject.SUBJECTID == subjectID)
                {
                    docSubjVM = thisDS;
                    break;
                }
            }
            if (docSubjVM == null)
            {
                return VitalEvents;
            }
            if (TGClass == ETemplateGroupClass.Org)
            {
                return VitalEvents;
            }
            // Replaces the shared ContentDir with one built for this subject as a Person, and
            // flags it NeedsReset before building.
            ContentDir = new DocContentDir();
            ContentDir.NeedsReset = true;
            ContentDir.BuildContentDirectory(ESubjectType.Person, docSubjVM, _DocDataVM);
            // primeDocEvent represents the document's own event: same document ID and event type,
            // marked as the main event, with date and place taken from this subject. It is passed
            // to every builder below as the reference event. PrimeSource requires both the data
            // service's check and a primary field in the template.
            var primeDocEvent =
                new Wrappers.AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, _DocDataVM.EVENTTYPECODE));
            primeDocEvent.IsMainEvent = true;
            primeDocEvent.PrimeSource = _dataService.IsPrimeSource(_DocDataVM, primeDocEvent) && hasPrimaryField;
            bool bChanged;
            ApplyEventDate(primeDocEvent, docSubjVM, out bChanged);
            string PlacesDetails;
            bool placesChanged;
            primeDocEvent.PLACESUMMARY = BuildDocSubjPlaceSummary(docSubjVM, 0, false, out PlacesDetails,
                out placesChanged).Trim();
            primeDocEvent.PLACEDETAIL = PlacesDetails;
            // True if either the date or any place content changed; for example, an unchanged date
            // with one changed place value still gives true.
            primeDocEvent.HadChanges = bChanged || placesChanged;

            // When the template has a primary field, only the principal subject gets vital events;
            // for any other subject the returned list stays empty.
            if (docSubjVM.SUBJDOCLINK.ISPRINCIPALSUBJECT || !hasPrimaryField)
            {
                switch (_DocDataVM.EVENTTYPECODE)
                {
                    case Constants.BIRTH_EVENTTYPE:
                        //check for both, and just mark primary date if birth is found, and continue as normal
                        Wrappers.AssertedTargetModelVM birthEvent;
                        // The third argument to BuildBirthEvent and BuildDeathEvent is true only
                        // for the builder that matches the document's own event type: birth here,
                        // death in the next case, and false everywhere else.
                        if (BuildBirthEvent(docSubjVM, primeDocEvent, true, out birthEvent))
                        {
                            VitalEvents.Add(birthEvent);
                        }
                        Wrappers.AssertedTargetModelVM deathFromChristenEvent;
                        if (BuildDeathEvent(docSubjVM, primeDocEvent, false, out deathFromChristenEvent))
                        {
                            VitalEvents.Add(deathFromChristenEvent);
                        }
                        break;

                    case Constants.DEATH_EVENTTYPE:
                        //check for both, and just mark primary date if death is found, and continue as normal
                        Wrappers.AssertedTargetModelVM deathEvent;
                        if (BuildDeathEvent(docSubjVM, primeDocEvent, true, out deathEvent))
                        {
                            VitalEvents.Add(deathEvent);
                        }

                        Wrappers.AssertedTargetModelVM birthFromDeathEvent;
                        // A birth derived from age at death is tried only when no direct birth was
                        // built, so at most one of the two is added.
                        if (BuildBirthEvent(docSubjVM, primeDocEvent, false, out birthFromDeathEvent))
                        {
                            VitalEvents.Add(birthFromDeathEvent);
                        }
                        else
                        {
                            Wrappers.AssertedTargetModelVM calcBirthEvent;
                            if (BuildBirthFromAgeAtDeathEvent(docSubjVM, primeDocEvent, out calcBirthEvent))
                            {
                                VitalEvents.Add(calcBirthEvent);
                            }
                        }
                        break;
                    // Only the marriage case adds primeDocEvent itself, and only when it has a
                    // date or a place summary; an empty date with a non-empty place summary still
                    // adds it.
                    case Constants.MARRIAGE_EVENTTYPE:
                        if (!string.IsNullOrEmpty(primeDocEvent.TargetDATE) || !string.IsNullOrEmpty(primeDocEvent.PLACESUMMARY))
                        {
                            VitalEvents.Add(primeDocEvent);
                        }
                        Wrappers.AssertedTargetModelVM otherBirthEvent;
                        if (BuildBirthEvent(docSubjVM, primeDocEvent, false, out otherBirthEvent))
                        {
                            VitalEvents.Add(otherBirthEvent);
                        }
                        else
                        {
                            Wrappers.AssertedTargetModelVM otherCalcBirthEvent;
                            if (BuildBirthFromAgeAtDeathEvent(docSubjVM, primeDocEvent, out otherCalcBirthEvent))
                            {
                                VitalEvents.Add(otherCalcBirthEvent);
                            }
                        }
                        Wrappers.AssertedTargetModelVM deathEvent3;
                        if (BuildDeathEvent(docSubjVM, primeDocEvent, false, out deathEvent3))
                        {
                            VitalEvents.Add(deathEvent3);
                        }
                        break;
                    default:
                        // Any other event type tries a direct birth and then its age-derived
                        // fallback. Death follows a chain: a direct death, then burial, then death
                        // on a voyage, each tried only when the one before it found nothing.
                        Wrappers.AssertedTargetModelVM birthEvent2;
                        if (BuildBirthEvent(docSubjVM, primeDocEvent, false, out birthEvent2))
                        {
                            VitalEvents.Add(birthEvent2);
                        }
                        else
                        {
                            Wrappers.AssertedTargetModelVM calcBirthEvent;
                            if (BuildBirthFromAgeAtDeathEvent(docSubjVM, primeDocEvent, out calcBirthEvent))
                            {
                                VitalEvents.Add(calcBirthEvent);
                            }
                        }
                        Wrappers.AssertedTargetModelVM deathEvent4;
                        if (BuildDeathEvent(docSubjVM, primeDocEvent, false, out deathEvent4))
                        {
                            VitalEvents.Add(deathEvent4);
                        }
                        else
                        {                            
                            Wrappers.AssertedTargetModelVM deathEvent5;                            
                            if (BuildDeathByBurialEvent(docSubjVM, primeDocEvent, out deathEvent5))
                            {
                                VitalEvents.Add(deathEvent5);
                            }
                            else {
                                Wrappers.AssertedTargetModelVM deathEvent6;
                                if (BuildDeathOnVoyageEvent(docSubjVM, primeDocEvent, out deathEvent6))
                                {
                                    VitalEvents.Add(deathEvent6);
                                }
                            }
                        }
                        break;
                }
            }

            _DocDataVM = null;
            return VitalEvents;

        }
        /// <summary>
        /// Builds the event tree from the events of the current document.
        /// </summary>
        /// <param name="extDataAccess">Only used for external data access for first initial tree fill</param>
        public ObservableCollection<Wrappers.TreeGridRecordVM> GetDocEventTree(bool forExport = false, IExtDataAccess extDataAccess = null)
        {
            // CleanEvents swaps in a new Events collection, so each call returns a new collection.
            // _SubjDataVM is cleared so that only the document reference is set while the tree is
            // built.
            CleanEvents();
            _SubjDataVM = null;
            _DocDataVM = _dataService.GetCurrentDocument();
            _CurrentTemplate = _dataService.GetCurrentTemplate();
            _CurrentTemplateGroup = _dataService.GetTemplateGroup(_CurrentTemplate.TEMPLATEGROUPCODE.GetValueOrDefault(), 0);
            // _extDataAccess is kept after the call, unlike the document and template fields,
            // which are cleared below.
            _extDataAccess = extDataAccess;
            // _loadingTree is set only for the duration of BuildEntireEventsTree.
            _loadingTree = true;
            BuildEntireEventsTree(forExport);
            _loadingTree = false;
            _CurrentTemplate = null;
            _CurrentTemplateGroup = null;
            _DocDataVM = null;

            return Events;
        }
        /// <summary>
        /// Builds the tree into Events from the current subject instead of the document: _DocDataVM
        /// is cleared and _SubjDataVM is set. Unlike GetDocEventTree, it does not load the template
        /// fields and returns nothing, so callers read Events afterwards.
        /// </summary>
        public void FillSubjEventTree(bool forExport = false)
        {
            CleanEvents();
            _DocDataVM = null;

            _SubjDataVM = _dataService.GetCurrentSubject();
            BuildEntireEventsTree(forExport);
            _CurrentTemplate = null;
            _CurrentTemplateGroup = null;
            _SubjDataVM = null;

        }
        /// <summary>
        /// Appends a blank, user-definable event with no event type to the document, and a matching
        /// top-level row to Events.
        /// </summary>
        public void AddNewEvent()
        {
            long? newEvtTypeCd = null;
            _DocDataVM = _dataService.GetCurrentDocument();
            Wrappers.AssertedTargetModelVM newEvent = null;
            newEvent = new Wrappers.AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, newEvtTypeCd));
            newEvent.IsUserdefineable = true;
            _DocDataVM.Events.Add(newEvent);
            // Set after the Add, so the count already includes the new event; the first event in
            // an empty document gets 1.
            newEvent.SEQUENCENO = _DocDataVM.Events.Count;
            if (newEvent != null)
            {
                Events.Add(BuildEventTree(newEvent));
            }
            _DocDataVM = null;
        }
        /// <summary>
        /// Appends a new user-definable event and copies the original event's content into it with
        /// CopyATM. The row passed in may be any row of the tree; it is walked up to its level-1
        /// ancestor, whose model's SourceObject identifies the original event.
        /// </summary>
        public void DuplicateEvent(Wrappers.TreeGridRecordVM dupEventRec)
        {
            long? newEvtTypeCd = null;
            _DocDataVM = _dataService.GetCurrentDocument();
            Wrappers.AssertedTargetModelVM newEvent = null;
            newEvent = new Wrappers.AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, newEvtTypeCd));
            newEvent.IsUserdefineable = true;
            _DocDataVM.Events.Add(newEvent);
            newEvent.SEQUENCENO = _DocDataVM.Events.Count;

            // For example, a row at level 3 climbs two ParentRec steps to reach its level-1 event
            // row.
            while (dupEventRec != null && dupEventRec.Level > 1)
            {
                dupEventRec = dupEventRec.ParentRec;
            }
            if (dupEventRec == null)
            {
                return;
            }
            Wrappers.AssertedTargetModelVM originalEvent = null;
            foreach (Wrappers.AssertedTargetModelVM eA in _DocDataVM.Events)
            {
                // The match is by reference: the row's SourceObject must be the same object
                // instance as an entry in _DocDataVM.Events.
                if (((EventGridModel)dupEventRec.Model).SourceObject == eA)
                {
                    originalEvent = eA;
                    break;
                }
            }
            // If no event matches, the new event stays blank but still receives a row.
            if (originalEvent != null)
            {
                newEvent.CopyATM(originalEvent);
            }
            if (newEvent != null)
            {
                Events.Add(BuildEventTree(newEvent));
            }
            _DocDataVM = null;
        }
        /// <summary>
        /// Removes the event that owns the given row. It climbs to the level-1 row, finds that
        /// row's event in the document by reference, clears the event's SubGroups, and removes both
        /// the event and the row. ReorderEvents then runs even when no event matched.
        /// </summary>
        public void RemoveEvent(Wrappers.TreeGridRecordVM delEventRec)
        {
            _DocDataVM = _dataService.GetCurrentDocument();
            while (delEventRec != null && delEventRec.Level > 1)
            {
                delEventRec = delEventRec.ParentRec;
            }
            if (delEventRec == null)
            {
                return;
            }

            Wrappers.AssertedTargetModelVM otToRemove = null;
            foreach (Wrappers.AssertedTargetModelVM eA in _DocDataVM.Events)
            {
                if (((EventGridModel)delEventRec.Model).SourceObject == eA)
                {
                    otToRemove = eA;
                    break;
                }
            }
            if (otToRemove != null)
            {
                otToRemove.SubGroups.Clear();
                _DocDataVM.Events.Remove(otToRemove);
                Events.Remove(delEventRec);
            }
            ReorderEvents();
            _DocDataVM = null;
        }
        /// <summary>
        /// Rebuilds the event's subject title with PrepareSubjectTitle and copies it into the row's
        /// second column. Returns true only when the text differs from what was there; a null row
        /// returns false.
        /// </summary>
        public bool UpdateSubjectTitle(Wrappers.TreeGridRecordVM eventRec)
        {
            if (eventRec != null)
            {
                Wrappers.AssertedTargetModelVM eATM = (((EventGridModel)eventRec.Model).SourceObject) as Wrappers.AssertedTargetModelVM;
                PrepareSubjectTitle(eATM);


                // A culture-sensitive, case-sensitive comparison; a null title compared with empty
                // text counts as different.
                if (string.Compare(eventRec.Column2Text, eATM.TargetSubjectTitle) != 0)
                {
                    eventRec.Column2Text = eATM.TargetSubjectTitle;
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Finds the document subject with subjectID and applies that person to the event through
        /// ApplyPersonToEvent. The loop does not stop at a match, so the last matching subject is
        /// used; an ID that matches no subject changes nothing.
        /// </summary>
        public void AddEventParticipant(Wrappers.AssertedTargetModelVM eventATM, long? subjectID)
        {
            _DocDataVM = _dataService.GetCurrentDocument();
            Wrappers.DocumentSubjectModelVM addedDocSubj = null;
            foreach (Wrappers.DocumentSubjectModelVM subj in _DocDataVM.DocSubjects)
            {
                if (subj.Subject.SUBJECTID == subjectID)
                {
                    addedDocSubj = subj;
                }

            }
            if (addedDocSubj != null)
            {
                ApplyPersonToEvent(addedDocSubj, eventATM, true);
            }
            _DocDataVM = null;
        }
        /// <summary>
        /// Removes a participant from both the event model and the tree. A Person row is first
        /// replaced by its parent record, and the event is read from that record's model. Tree rows
        /// change only after RemovePersonFromEventATM reports success.
        /// </summary>
        public void RemoveEventParticipant(Wrappers.TreeGridRecordVM delRec) 
        {
            _DocDataVM = _dataService.GetCurrentDocument();
            if(delRec.RecType == ETreeRecordType.Person)
            {
                Wrappers.TreeGridRecordVM delParent; // placeholder , not used
                delRec = FindParentRecord(delRec, out delParent);
            }
            Wrappers.AssertedTargetModelVM eventMod = (((EventGridModel)delRec.Model).SourceObject) as Wrappers.AssertedTargetModelVM;
            if (RemovePersonFromEventATM(eventMod))
            {
                Wrappers.TreeGridRecordVM eventRec = null;
                // FindParentRecord returns the row that holds the participant rows and outputs the
                // owning event row. When that parent's ExportTypeCode is not 10, the tree is left
                // as it is while the model removal above stays in effect.
                Wrappers.TreeGridRecordVM parentOfPartRec = FindParentRecord(delRec, out eventRec);
                if(parentOfPartRec.ExportTypeCode!=10)
                {
                    /* External Access Action */
                    LogUtil.Log("External Access: Removing Event Participant found incorrect parent.", ELogPriority.Information);
                    return;
                }
                    
                // Grandchild rows are cleared before the row's own children are cleared and before
                // the row is detached from its parent.
                foreach (Wrappers.TreeGridRecordVM childPartRec in delRec.Children)
                {
                    if (childPartRec.Children.Count > 0)
                    {
                        childPartRec.Children.Clear();
                    }

                }
                delRec.Children.Clear();
                parentOfPartRec.Children.Remove(delRec);
                if (eventRec != null)
                {
                    Wrappers.AssertedTargetModelVM eATM = (((EventGridModel)eventRec.Model).SourceObject) as Wrappers.AssertedTargetModelVM;
                    PrepareSubjectTitle(eATM);
                    eventRec.Column2Text = eATM.TargetSubjectTitle;
                    // _eventNameAutoGenerated is set only around the assignment of the parent's
                    // participant count text.
                    _eventNameAutoGenerated = true;
                    parentOfPartRec.Column2Text = GetEventSubjectCount(eATM);
                    _eventNameAutoGenerated = false;
                }

                // The remaining participant rows are renumbered from 1. For example, after the
                // second of three is removed, the other two get 1 and 2, each with two siblings.
                for (int i = 0; i < parentOfPartRec.Children.Count; i++)
                {
                    SetSequenceNo(parentOfPartRec.Children[i], i + 1, parentOfPartRec.Children.Count, true);

                }
            }

            _CurrentTemplate = null;
            _CurrentTemplateGroup = null;
            _DocDataVM = null;
        }

        /// <summary>
        /// Stamps the sequence number and sibling count onto a row and down its subtree. It stops
        /// at the first child whose kind (person or participant versus other) differs from isPersonType,
        /// so participant and event numbering stay apart.
        /// </summary>
        private void SetSequenceNo(Wrappers.TreeGridRecordVM treeGridRec, long seqNo, int numItems, bool isPersonType)
        {
            treeGridRec.SequenceNo = seqNo;
            treeGridRec.NumSiblings = numItems;
            if (treeGridRec.Children != null)
            {
                foreach (Wrappers.TreeGridRecordVM child in treeGridRec.Children)
                {                    
                    // The loop returns at the first mismatched child rather than skipping it. For
                    // example, with isPersonType true and children Person, Key, EventRec, the
                    // first two are stamped and the third and any later children are not visited.
                    if (child.RecType == ETreeRecordType.Person || child.RecType == ETreeRecordType.Key)
                    {
                        if ( !isPersonType) // exit when not equal
                            return;
                    }
                    else
                    {
                        if (isPersonType) // exit when not equal
                            return;
                    }
                    SetSequenceNo(child, seqNo, numItems, isPersonType);
                }
            }
        }
  
        /// <summary>
        /// Events is set only for this call and is restored to its former collection afterwards.
        /// </summary>
        public void MoveParticipant(ObservableCollection<Wrappers.TreeGridRecordVM> events, Wrappers.TreeGridRecordVM mvRec, bool dirUp, out Wrappers.TreeGridRecordVM selectedItem)
        {
            var formerEvents = Events;
            Events = events;
            // The core overload and FindParentRecord run while Events holds the caller's
            // collection.
            MoveParticipant(mvRec, dirUp, out selectedItem);
            Events = formerEvents;
        }
        /// <summary>
        /// Moves a participant row one place up or down among its siblings, and moves the event's
        /// SubGroups entry between the same two indices, so row order and SubGroups order must
        /// already agree. A Person row is first replaced by its parent record, and selectedItem
        /// returns the row actually moved. All siblings are then renumbered from 1.
        /// </summary>
        public void MoveParticipant(Wrappers.TreeGridRecordVM mvRec, bool dirUp, out Wrappers.TreeGridRecordVM selectedItem)
        {
            _DocDataVM = _dataService.GetCurrentDocument();
            _SubjDataVM = _dataService.GetCurrentSubject();

            Wrappers.TreeGridRecordVM eventRec = null;
            if (mvRec.RecType == ETreeRecordType.Person)
            {
                mvRec = FindParentRecord(mvRec, out eventRec);
            } 
            selectedItem = mvRec;
            Wrappers.TreeGridRecordVM eventParentRec;
            Wrappers.TreeGridRecordVM personParentRec = FindParentRecord(mvRec, out eventParentRec);
            int origIndx = personParentRec.Children.IndexOf(mvRec);
            // For example, origIndx 2 moving up gives destIndx 1. Callers must not move the first
            // row up or the last row down, because Move would receive an out-of-range index.
            int destIndx = origIndx + 1;
            if (dirUp)
            {
                destIndx = origIndx - 1;
            }
            personParentRec.Children.Move(origIndx, destIndx);
            for (int i = 0; i < personParentRec.Children.Count; i++)
            {
                SetSequenceNo(personParentRec.Children[i], i + 1, personParentRec.Children.Count, true);
            }
            Wrappers.AssertedTargetModelVM eventMod = (((EventGridModel)eventParentRec.Model).SourceObject) as Wrappers.AssertedTargetModelVM;
            eventMod.SubGroups.Move(origIndx, destIndx);
            _DocDataVM = null;
            _SubjDataVM = null;
        }
        /// <summary>
        /// The same temporary swap as the MoveParticipant wrapper; here the core overload reorders
        /// Events itself, so the caller's collection is the one that gets moved.
        /// </summary>
        public void MoveEvent(ObservableCollection<Wrappers.TreeGridRecordVM> events, Wrappers.TreeGridRecordVM mvRec, bool dirUp, out Wrappers.TreeGridRecordVM selectedItem)
        {
            var formerEvents = Events;
            Events = events;
            MoveEvent(mvRec, dirUp, out selectedItem);
            Events = formerEvents;
        }
        /// <summary>
        /// Moves a top-level event row one place within Events; any other row is first mapped to
        /// its event row through FindParentRecord, and that row must be in Events. Only the tree is
        /// reordered, not _DocDataVM.Events. Every event row is then renumbered with isPersonType
        /// false, so participant subtrees keep their own numbers.
        /// </summary>
        public void MoveEvent(Wrappers.TreeGridRecordVM mvRec, bool dirUp, out Wrappers.TreeGridRecordVM selectedItem)
        {
            _DocDataVM = _dataService.GetCurrentDocument();
            _SubjDataVM = _dataService.GetCurrentSubject();

            Wrappers.TreeGridRecordVM eventRec = null;
            if (mvRec.RecType != ETreeRecordType.EventRec)
            {
                mvRec = FindParentRecord(mvRec, out eventRec);
            }
            selectedItem = mvRec;
            if (Events == null || Events.Count == 0 || selectedItem == null)
                return;

            int origIndx = Events.IndexOf(mvRec);
            int destIndx = origIndx + 1;
            if (dirUp)
            {
                destIndx = origIndx - 1;
            }
            Events.Move(origIndx, destIndx);

            for (int i = 0; i < Events.Count; i++)
            {
                SetSequenceNo(Events[i], i + 1, Events.Count, false);
            }
            _DocDataVM = null;
            _SubjDataVM = null;
        }
        /// <summary>
        /// Releases the old collections rather than clearing them, drops the document and template
        /// references, and resets row IDs through ResetRowID before new empty collections are
        /// created.
        /// </summary>
        public void CleanEvents()
        {
            Events = null;
            WorkingEvents = null;
            CandidateEvents = null;
            _DocDataVM = null;
            _CurrentTemplate = null;
            _CurrentTemplateGroup = null;

            ResetRowID();

            WorkingEvents = new List<Wrappers.AssertedTargetModelVM>();
            CandidateEvents = new List<Wrappers.AssertedTargetModelVM>();
            Events = new ObservableCollection<Wrappers.TreeGridRecordVM>();
        }
        public void Cleanup()
        {
            Messenger.Default.Unregister<ExportPersonStatusMessage>(this, PersonStatusChange);
        }
        /// <summary>
        /// Builds a comma-separated place summary for one subject from the content records indexed
        /// by locDir, which maps an info type code to a position in DetailContentRecs. Address,
        /// house number and street types feed the address output. Every other type is mapped by
        /// FillPlaceFormatLevel to a level from 0 to 5 and a priority, and each level keeps the
        /// non-empty value with the lowest priority. Levels are joined from 5 down to 0, and empty
        /// levels can be filled from the document's AdmnPlaceList.
        /// </summary>
        private string GetDocSubjPlaceSummary(long placeFormatCode, Wrappers.DocumentSubjectModelVM docSubj, long? roleCode,
            Dictionary<long, int> locDir, bool fillFromDoc, out bool isPlaceDetail, out string address, out bool bChanged)
        {
            bChanged = false;
            var detailContentRecs = docSubj.DetailContentRecs;
            // Ends holding the lowest level that received a value; 9 means no level did.
            var maxLevelFound = 9;
            PLACEFORMATINFOTYPELINK placeFormatLink = new PLACEFORMATINFOTYPELINK();
            List<PLACEFORMATINFOTYPELINK> placeComponents = new List<PLACEFORMATINFOTYPELINK>();

            // Six slots for levels 0 to 5, each starting empty with priority 99 so that any lower
            // priority replaces it.
            for (int i = 0; i < 6; i++)
            {
                placeComponents.Add(new PLACEFORMATINFOTYPELINK() { PLACEFORMATCODE = null, INFOTYPECODE = null, InfoTypeName = "", LEVEL = i, PRIORITY = 99 });
            }
            string PlaceDetailAddress = "";
            string PlaceDetailVillage = "";
            string PlaceDetailCity = "";
            if (roleCode != null)
            {
                if(roleCode == 0) // if roleCode is 0 we need null as locDir doesn't include roleCode 0
                {
                    roleCode = null;
                }
            }
            foreach (var pair in locDir)
            {
                Wrappers.DOCUMENTDETAILSCONTENTVM content = detailContentRecs[pair.Value];
                // A single record with a different role ends the whole summary with empty results,
                // even after earlier records matched.
                if (content.ROLECODE != roleCode)
                {
                    isPlaceDetail = false;
                    address = "";
                    return "";
                }
                bChanged = bChanged || content.VALUEIsChanged;
                switch (pair.Key)
                {
                    case Constants.SUBJ_DOC_ADDRESS_INFOTYPECODE:
                        PlaceDetailAddress = GetDetailStringValue(docSubj, pair.Value, pair.Key, roleCode);
                        break;
                    case Constants.SUBJ_DOC_HOUSENUM_INFOTYPECODE:
                        PlaceDetailVillage = GetDetailStringValue(docSubj, pair.Value, pair.Key, roleCode);
                        break;
                    case Constants.SUBJ_DOC_STREET_INFOTYPECODE:
                        PlaceDetailCity = GetDetailStringValue(docSubj, pair.Value, pair.Key, roleCode);
                        break;
                    default:
                        // The same placeFormatLink object is reused for each info type and
                        // refilled by FillPlaceFormatLevel.
                        placeFormatLink.PLACEFORMATCODE = placeFormatCode;
                        placeFormatLink.INFOTYPECODE = pair.Key;
                        _dataService.FillPlaceFormatLevel(placeFormatLink);
                        if (placeFormatLink.LEVEL != null && placeFormatLink.LEVEL.Value >= 0 && placeFormatLink.LEVEL.Value < 6)
                        {
                            string placeStr = content.VALUESTRING;
                            if (content.VALUETYPE != EInfoValueType.String)
                            {
                                placeStr = content.VALUE;
                            }
                            // For example, two types at level 2 with priorities 5 and 3 keep the
                            // value with priority 3, whichever comes first; an equal priority does
                            // not replace the current value.
                            if (placeFormatLink.PRIORITY < placeComponents[placeFormatLink.LEVEL.Value].PRIORITY)
                            {
                                if (!string.IsNullOrEmpty(placeStr))
                                {
                                    placeComponents[placeFormatLink.LEVEL.Value].InfoTypeName = placeStr;
                                    placeComponents[placeFormatLink.LEVEL.Value].PRIORITY = placeFormatLink.PRIORITY;
                                    if (placeFormatLink.LEVEL.Value < maxLevelFound)
                                    {
                                        maxLevelFound = placeFormatLink.LEVEL.Value;
                                    }
                                }
                            }
                        }
                        break;
                }
            }
            // With no records and a role code, the result is empty. With no role code, an empty
            // locDir can still produce a summary from the document's place list.
            if (locDir.Count == 0 && roleCode != null)
            {
                isPlaceDetail = false;
                address = "";
                return "";
            }
            var strb = new StringBuilder("");
            // Highest level first: with A at level 5, B at level 2 and fillFromDoc false, the
            // result is "A, B".
            for (int i = 5; i >= 0; i--)
            {
                if (!string.IsNullOrEmpty(placeComponents[i].InfoTypeName))
                {
                    strb.Append(placeComponents[i].InfoTypeName);
                    strb.Append(", ");
                }
                else
                {
                    // Document places fill only levels below the lowest one supplied; for example,
                    // if the subject supplied level 3, only document levels 0 to 2 can be used.
                    if (!string.IsNullOrEmpty(_DocDataVM.AdmnPlaceList[i].InfoTypeName) && fillFromDoc && i < maxLevelFound)
                    {
                        strb.Append(_DocDataVM.AdmnPlaceList[i].InfoTypeName);
                        strb.Append(", ");
                    }
                }
            }
            string retStr = strb.ToString();
            // Removes the trailing separator left by the last appended component.
            if (retStr.EndsWith(", "))
            {
                retStr = retStr.Remove(retStr.Length - 2, 2);
            }
            // True only when the lowest level supplied was 4 or 5; 9, meaning nothing was found,
            // gives false.
            isPlaceDetail = maxLevelFound > 3 && maxLevelFound < 6;
            // A general address takes precedence; otherwise house number and street are joined
            // with a space and trimmed, so a missing part leaves no stray space.
            if (!string.IsNullOrEmpty(PlaceDetailAddress)) { 
                address = PlaceDetailAddress.Trim();
            }
            else
            {
                address = string.Format("{0} {1}", PlaceDetailVillage, PlaceDetailCity).Trim();
            }
            return retStr;
        }

        /// <summary>
        /// Looks up a birth place in a fixed order: the general, US and then Canada info types. If
        /// all three are empty, a born-same-county flag takes a partial place summary from the
        /// document; otherwise the document's TEMPLATECODE selects one template-specific info type,
        /// and the parish branch appends " Parish" to the value found. Other templates keep the
        /// empty value.
        /// </summary>
        private string GetBirthPlaceDetails(Wrappers.DocumentSubjectModelVM docSubj, long? roleCode = null)
        {
            string retVal = GetDetailStringForInfoType(docSubj, Constants.SUBJ_DOC_BPLACE_GENERAL_INFOTYPECODE, roleCode);
            if (string.IsNullOrEmpty(retVal))
            {
                retVal = GetDetailStringForInfoType(docSubj, Constants.SUBJ_DOC_BPLACE_US_INFOTYPECODE, roleCode);
                if (string.IsNullOrEmpty(retVal))
                {
                    retVal = GetDetailStringForInfoType(docSubj, Constants.SUBJ_DOC_BPLACECANADA_INFOTYPECODE, roleCode);
                    if (string.IsNullOrEmpty(retVal))
                    {
                        // A document without a template code uses 0, which matches none of the
                        // codes below.
                        long tempCode = _DocDataVM.TEMPLATECODE ?? 0;
                        if (GetBoolDetailString(docSubj, Constants.SUBJ_DOC_BORNSAMECOUNTY_INFOTYPECODE))
                        {
                            retVal = _dataService.GetPartialPlaceSummary(_DocDataVM, 2, 0);
                        }
                        else if (tempCode == 50922030589368577L)
                        {
                            retVal = GetDetailStringForInfoType(docSubj, Constants.SUBJ_DOC_BPLACE_ENG_IRELAND_INFOTYPECODE, roleCode);
                        }
                        else if (tempCode == 50922030589447752L)
                        {
                            retVal = GetDetailStringForInfoType(docSubj, Constants.SUBJ_DOC_BPLACE_ENG_SCOT_IREL_INFOTYPECODE, roleCode);
                        }
                        else if (tempCode == 50922030587784804L)
                        {
                            retVal = GetDetailStringForInfoType(docSubj, Constants.SUBJ_DOC_BPLACE_SCOT_IREL_INFOTYPECODE, roleCode);
                        }
                        //parish records
                        else if (tempCode == 50922030587479010L)
                        {
                            retVal = GetDetailStringForInfoType(docSubj, Constants.SUBJ_DOC_BPLACE_PARISH_INFOTYPECODE, roleCode);
                            retVal += " Parish";
                        }
                    }
                }
            }
            return retVal;

        }

    }
}
