/*
 * Turns the current document's subjects into generated events in WorkingEvents, and supplies the
 * per-subject detail lookups those builders use. BuildEventsForPrimarySubjects walks
 * _DocDataVM.DocSubjects once and rebuilds the shared ContentDir for each subject. For each
 * principal subject it merges that subject's date and place into a main event and dispatches to a
 * builder chosen by the document's event type code; it then runs FillSecondaryEvents for every
 * subject. In ALLPRIMARIESAREEVENT mode one main event is shared by all principals and appended
 * after the loop; in OVERRIDESASSOCIATED mode each principal gets its own event, appended right
 * after its secondary events. AskEventOverride, CheckForAddtlCandidateEvent and EventInUse compare
 * CandidateEvents with the document's existing Events. The Get* methods read detail strings
 * through ContentDir, which must already be built for the subject.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Data.SqlClient;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public partial class EventService : IEventService
    {
        #region Build event functions

        /// <summary>
        /// Build the content of major (document) events for principal subjects.
        /// </summary>
        /// <param name="eMainEventMode"></param>
        private void BuildEventsForPrimarySubjects(EMainEventMode eMainEventMode)
        {
            // Extract events appropriate to principal subjects. 
            if (eMainEventMode != EMainEventMode.ALLPRIMARIESAREEVENT &&
                eMainEventMode != EMainEventMode.OVERRIDESASSOCIATED)
                return;

            // Stays null in OVERRIDESASSOCIATED mode until the first principal subject is reached.
            // In ALLPRIMARIESAREEVENT mode it is created once below and shared by every subject in
            // the loop, so date, place and type adjustments accumulate across principals.
            AssertedTargetModelVM mainAtmEVT = null;
            // A document without an event type code produces no events at all, in either mode.
            if (_DocDataVM.EVENTTYPECODE != null)
            {
                if (eMainEventMode == EMainEventMode.ALLPRIMARIESAREEVENT)
                {
                    mainAtmEVT = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, _DocDataVM.EVENTTYPECODE));
                    mainAtmEVT.IsMainEvent = true;
                }
                // result accumulates the builder outcome of every principal and is never reset. A
                // single false from any principal therefore blocks the final add in
                // ALLPRIMARIESAREEVENT mode, and every later per-principal add in
                // OVERRIDESASSOCIATED mode.
                bool result = true;
                bool evtResult = false;

                foreach (DocumentSubjectModelVM docSubj in _DocDataVM.DocSubjects)
                {
                    evtResult = false;

                    // ContentDir is rebuilt here when flagged and then flagged again at once, so
                    // each following subject gets a fresh directory. ContentDir must already exist
                    // before this method runs, because it is dereferenced here.
                    if (ContentDir.NeedsReset)
                    {
                        ContentDir = new DocContentDir();
                        ContentDir.BuildContentDirectory(ESubjectType.Person, docSubj, _DocDataVM);
                    }
                    ContentDir.NeedsReset = true;
                    if (docSubj.SUBJDOCLINK.ISPRINCIPALSUBJECT)
                    {
                        // Each principal in this mode gets its own event, titled from the event
                        // type lookup. When the lookup returns null, the title keeps whatever
                        // BuildNewEvent set, and the type name copies it.
                        if (eMainEventMode == EMainEventMode.OVERRIDESASSOCIATED)
                        {
                            mainAtmEVT = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, _DocDataVM.EVENTTYPECODE));
                            EVENTTYPELOOKUP et = _dataService.GetEventType((long)_DocDataVM.EVENTTYPECODE);
                            if (et != null)
                                mainAtmEVT.TargetTitle = et.EVENTTYPENAME;
                            mainAtmEVT.TargetTypeName = mainAtmEVT.TargetTitle;
                            mainAtmEVT.IsMainEvent = true;
                        }
                        // Snapshot of the date before ApplyEventDate overwrites it, so the
                        // previous principal's date can be compared and possibly restored.
                        string srcEvtDate = string.Copy(mainAtmEVT.TargetDATE);
                        int srcEvtSortDate = mainAtmEVT.TargetSORTDATE;
                        // isFreedman is true only for the news article and obituary templates, and
                        // is passed straight into ApplyEventDate.
                        bool isFreedman = (_DocDataVM.TEMPLATECODE == Constants.DOC_NEWSARTICLE_TEMPLATECODE || _DocDataVM.TEMPLATECODE == Constants.DOC_OBITUARY_TEMPLATECODE) ? true : false;
                        bool onlyOneTravelReference;
                        ApplyEventDate(mainAtmEVT, docSubj, out onlyOneTravelReference, isFreedman);
                        // An empty previous date means no earlier principal set one, so no
                        // conflict is checked. Otherwise a case-insensitive difference in
                        // ALLPRIMARIESAREEVENT mode warns and keeps the longer text. For example,
                        // a previous "12 Mar 1901" (11 chars) against a new "1901" (4) restores
                        // the previous date and sort date; an equal-length or longer new date is
                        // kept.
                        if (!string.IsNullOrEmpty(srcEvtDate) && string.Compare(mainAtmEVT.TargetDATE, srcEvtDate, StringComparison.CurrentCultureIgnoreCase) != 0)
                        {
                            // Report inconsistent event dates for user to correct in event list.
                            if (eMainEventMode == EMainEventMode.ALLPRIMARIESAREEVENT)
                            {
                                if (false == SilentMode)
                                {
                                    _dialogService.ShowWarningMessage(
                                        "Inconsistent event dates found.  Check generated event for desired date.",
                                        "Event Generation Warning");
                                }
                                if (srcEvtDate.Length > mainAtmEVT.TargetDATE.Length)
                                {
                                    mainAtmEVT.TargetDATE = srcEvtDate;
                                    mainAtmEVT.TargetSORTDATE = srcEvtSortDate;
                                }
                            }
                        }
                        // Primary source document place (eg, Venue + Place at bottom of MAIN page).
                        bool sameAsPrev;
                        // Place summary and venue name for this subject; the summary is trimmed,
                        // the venue returned through institutionPlace is not.
                        string place2 = BuildDocSubjPlaceSummary(docSubj, 0, true, out string institutionPlace, out sameAsPrev).Trim();
                        // Not yet added to output list...
                        if (string.IsNullOrEmpty(mainAtmEVT.PLACESUMMARY))
                        {
                            mainAtmEVT.PLACESUMMARY = place2;
                        }
                        // Check for inconsistencies
                        else if (!string.IsNullOrEmpty(place2))
                        {
                            // The warning is limited to ALLPRIMARIESAREEVENT mode, but the
                            // longer-wins replacement below runs in both modes. For example,
                            // "Boston" is replaced by "Boston, Suffolk, Massachusetts", but not
                            // the other way round.
                            if (string.Compare(mainAtmEVT.PLACESUMMARY, place2, StringComparison.CurrentCultureIgnoreCase) != 0 && eMainEventMode == EMainEventMode.ALLPRIMARIESAREEVENT)
                            {
                                if (false == SilentMode)
                                {
                                    _dialogService.ShowWarningMessage(
                                        "Inconsistent event location found.  Check generated event for desired location.",
                                        "Event Generation Warning");
                                }
                            }
                            if (place2.Length > mainAtmEVT.PLACESUMMARY.Length)
                            {
                                mainAtmEVT.PLACESUMMARY = place2;
                            }
                        }
                        // The venue name follows the same rule as the place summary. The first
                        // non-empty value fills it, later differing values warn only in
                        // ALLPRIMARIESAREEVENT mode, and the longer string wins.
                        if (string.IsNullOrEmpty(mainAtmEVT.PLACEDETAIL))
                        {
                            mainAtmEVT.PLACEDETAIL = institutionPlace;
                        }
                        else if (!string.IsNullOrEmpty(institutionPlace))
                        {
                            if (string.Compare(mainAtmEVT.PLACEDETAIL, institutionPlace, StringComparison.CurrentCultureIgnoreCase) != 0 && eMainEventMode == EMainEventMode.ALLPRIMARIESAREEVENT)
                            {
                                if (false == SilentMode)
                                {
                                    _dialogService.ShowWarningMessage(
                                        "Inconsistent event venue name found.  Check generated event for desired name.",
                                        "Event Generation Warning");
                                }
                            }
                            if (institutionPlace.Length > mainAtmEVT.PLACEDETAIL.Length)
                            {
                                mainAtmEVT.PLACEDETAIL = institutionPlace;
                            }
                        }

                        // Handle events associated with document type.
                        switch (_DocDataVM.EVENTTYPECODE)
                        {
                            // Builders receive the main event and true as their third argument.
                            // Their out events are discarded here; only the returned bool feeds
                            // result.
                            case Constants.RESIDENCE_EVENTTYPE:
                            case Constants.TAXES_EVENTTYPE:
                                evtResult = BuildResidenceEvent(docSubj, mainAtmEVT, true, out AssertedTargetModelVM resATM);
                                break;
                            case Constants.RELIGION_EVENTTYPE:
                            case Constants.MARRIAGE_EVENTTYPE:
                            case Constants.BAPTISM_EVENTTYPE:
                            case Constants.CONFIRMATION_EVENTTYPE:
                            case Constants.BAR_MITZVAH_EVENTTYPE:
                            case Constants.BAT_MITZVAH_EVENTTYPE:
                                // This type is replaced only when the mother suppression switch is
                                // set. The title is then looked up by the new type code.
                                if (mainAtmEVT.TargetTypeCode != null && mainAtmEVT.TargetTypeCode == Constants.BAPTISM_EVENTTYPE)
                                {
                                    // The baptism-to-christening switch is driven by a common
                                    // boolean setting, not by the subject. The new title is looked
                                    // up by the new code and falls back to the existing title when
                                    // the lookup returns null.
                                    if (GetBoolCommonString(FREEDMANCOMMON_XREF.MOTHERSUPPRESSIONSWITCH))
                                    {
                                        mainAtmEVT.TargetTypeCode = Constants.CHRISTENING_EVENTTYPE;
                                        EVENTTYPELOOKUP et = _dataService.GetEventType((long)mainAtmEVT.TargetTypeCode);
                                        if (et != null)
                                            mainAtmEVT.TargetTitle = et.EVENTTYPENAME;
                                        mainAtmEVT.TargetTypeName = mainAtmEVT.TargetTitle;
                                    }
                                }
                                else if (mainAtmEVT.TargetTypeCode != null && mainAtmEVT.TargetTypeCode == Constants.BAR_MITZVAH_EVENTTYPE)
                                {
                                    // SEX is uppercased and tested for an F, K or W prefix. A
                                    // matching subject changes the main event itself into a bat
                                    // mitzvah, with its title looked up by the new code.
                                    if (docSubj.Subject.SEX.ToUpper().StartsWith("F") || docSubj.Subject.SEX.ToUpper().StartsWith("K") || docSubj.Subject.SEX.ToUpper().StartsWith("W"))
                                    {
                                        mainAtmEVT.TargetTypeCode = Constants.BAT_MITZVAH_EVENTTYPE;
                                        EVENTTYPELOOKUP et = _dataService.GetEventType((long)mainAtmEVT.TargetTypeCode);
                                        if (et != null)
                                            mainAtmEVT.TargetTitle = et.EVENTTYPENAME;
                                        mainAtmEVT.TargetTypeName = mainAtmEVT.TargetTitle;
                                    }
                                }

                                // Every type in this group ends here, after any type-code change
                                // above.
                                evtResult = BuildReligionEvent(docSubj, mainAtmEVT, true, out AssertedTargetModelVM rel1920ATM);
                                break;
                            case Constants.DEED_EVENTTYPE:
                            case Constants.LAND_EVENTTYPE:
                                evtResult = BuildLandEvent(docSubj, mainAtmEVT);
                                break;
                            case Constants.EDUCATION_EVENTTYPE:
                            case Constants.GRADUATION_EVENTTYPE:
                                evtResult = BuildEducationEvent(docSubj, mainAtmEVT);
                                break;
                            case Constants.BIRTH_EVENTTYPE:
                                evtResult = BuildBirthEvent(docSubj, mainAtmEVT, true, out AssertedTargetModelVM birthATM);
                                break;
                            case Constants.DEATH_EVENTTYPE:
                                evtResult = BuildDeathEvent(docSubj, mainAtmEVT, true, out AssertedTargetModelVM deathATM);
                                break;
                            case Constants.FUNERAL_EVENTTYPE:
                                evtResult = BuildFuneralEvent(docSubj, mainAtmEVT, true, out AssertedTargetModelVM funATM);
                                break;
                            case Constants.BURIAL_EVENTTYPE:
                                evtResult = BuildBurialEvent(docSubj, mainAtmEVT, true, out AssertedTargetModelVM burATM);
                                break;
                            case Constants.WILL_EVENTTYPE:
                                evtResult = BuildWillEvent(docSubj, mainAtmEVT, true, out AssertedTargetModelVM willATM);
                                break;
                            case Constants.TRAVEL_EVENTTYPE:
                                // In US Immigration: allowed to specify multiple selected persons, not just one.
                                bool isImmigrant = GetBoolDetailString(docSubj, IMMIGRATIONTREERECKEYWRAPPER.IMMIGRANT);
                                // The first traveler fixes the event type: Immigration if that
                                // subject is flagged as an immigrant, Travel otherwise. Later
                                // travelers are built into the same event even when their flag
                                // disagrees; a mismatch only triggers a warning.
                                if (mainAtmEVT.TargetTypeCode == null || mainAtmEVT.SubGroups.Count == 0)
                                {
                                    mainAtmEVT.TargetTypeCode = (isImmigrant ? Constants.IMMIGRATION_EVENTTYPE : Constants.TRAVEL_EVENTTYPE);
                                    evtResult = BuildTravelEvent(docSubj, mainAtmEVT);
                                }
                                else
                                {
                                    if (isImmigrant != (mainAtmEVT.TargetTypeCode == Constants.IMMIGRATION_EVENTTYPE))
                                    {
                                        if (false == SilentMode)
                                        {
                                            _dialogService.ShowWarningMessage(
                                                "Some primary persons were marked as immigrants, but not all." +
                                                Environment.NewLine + "Only those persons will be in the Immigration event (no travel event generated).",
                                                "Inconsistent Designation of Travelers as Immigrants");
                                        }
                                    }
                                    evtResult = BuildTravelEvent(docSubj, mainAtmEVT);
                                }
                                break;
                            case Constants.EMIGRATION_EVENTTYPE:
                                evtResult = BuildEmigrationEvent(docSubj, mainAtmEVT);
                                break;
                            case Constants.NATURALIZATION_EVENTTYPE:
                                evtResult = BuildNaturalizationEvent(docSubj, mainAtmEVT, true, out AssertedTargetModelVM naturATM);
                                break;
                            case Constants.MILITARY_SERVICE_EVENTTYPE:
                                evtResult = BuildMilitaryServiceEvent(docSubj, mainAtmEVT, true, out AssertedTargetModelVM militaryATM);
                                break;
                            case Constants.SSDI_EVENTTYPE:
                                evtResult = BuildSSDIEvent(docSubj, mainAtmEVT, true, out AssertedTargetModelVM currentServerEvent);
                                break;
                            // Employment, membership and citizenship have no builder. evtResult
                            // stays false, so result turns false for the rest of the document.
                            case Constants.EMPLOYMENT_EVENTTYPE:
                            case Constants.MEMBERSHIP_EVENTTYPE:
                            case Constants.CITIZENSHIP_EVENTTYPE:
                                break;
                            default:
                                // Any other type is built generically only for a main event with a
                                // positive type code on one of the two generic templates.
                                // Otherwise evtResult stays false.
                                if (mainAtmEVT != null && mainAtmEVT.IsMainEvent && _DocDataVM.EVENTTYPECODE > 0 &&
                                    (_DocDataVM.TEMPLATECODE == Constants.DOC_GENERIC_TEMPLATECODE || _DocDataVM.TEMPLATECODE == Constants.DOC_GENERIC_TABULAR_TEMPLATECODE))
                                {
                                    evtResult = BuildGenericEvent(docSubj, mainAtmEVT);
                                }
                                break;
                        }
                        // Example: principals returning true, false, true leave result false after
                        // the second one.
                        result = result & evtResult;
                    }
                    // Handle situation where this is not a primary (this Document Subject).
                    if (mainAtmEVT == null || (eMainEventMode == EMainEventMode.OVERRIDESASSOCIATED && docSubj.SUBJDOCLINK.ISPRINCIPALSUBJECT == false))
                    {
                        mainAtmEVT = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, _DocDataVM.EVENTTYPECODE));
                        mainAtmEVT.IsMainEvent = true;
                        FillSecondaryEvents(docSubj, mainAtmEVT);
                        mainAtmEVT = null;
                    }
                    else
                    {
                        // In ALLPRIMARIESAREEVENT mode every subject, principal or not, lands here
                        // and derives its secondary events from the shared main event.
                        FillSecondaryEvents(docSubj, mainAtmEVT);
                    }
                    // Per-principal main events are appended after that principal's secondary
                    // events.
                    if (mainAtmEVT != null && result == true && eMainEventMode == EMainEventMode.OVERRIDESASSOCIATED)
                        this.WorkingEvents.Add(mainAtmEVT);
                }
                // Add main event to List.                
                if (mainAtmEVT != null && result == true && eMainEventMode == EMainEventMode.ALLPRIMARIESAREEVENT)
                {
                    // Non-principal subjects are attached to the shared event as participants only
                    // after all principals have been processed; principals are not added again
                    // here.
                    foreach (DocumentSubjectModelVM docSubj in _DocDataVM.DocSubjects)
                    {
                        // This test does not depend on docSubj. For a death event on an obituary
                        // template, every subject is skipped and the main event is added without
                        // the non-principals.
                        if (_DocDataVM.EVENTTYPECODE == Constants.DEATH_EVENTTYPE && _DocDataVM.TEMPLATECODE == Constants.DOC_OBITUARY_TEMPLATECODE)
                            continue;
                        if (!docSubj.SUBJDOCLINK.ISPRINCIPALSUBJECT)
                        {
                            // A null return leaves the subject off the event. Otherwise its
                            // remarks, page, line, column and source detail are filled from this
                            // subject's detail values, and its comments from the document
                            // description.
                            AssertedTargetModelVM atmSUBJ = ApplyPersonToEvent(docSubj, mainAtmEVT, false);
                            if (atmSUBJ != null)
                            {
                                atmSUBJ.REMARKS = GetRemarksDetail(docSubj);
                                atmSUBJ.Page = GetPageDetail(docSubj);
                                atmSUBJ.Line = GetLineDetail(docSubj);
                                atmSUBJ.Column = GetColumnDetail(docSubj);
                                atmSUBJ.ISPRINCIPAL = false;
                                // GROUPCLASS is cast through int to reach ETemplateGroupClass, so
                                // _CurrentTemplateGroup must be set before this point.
                                ETemplateGroupClass tmplClass = (ETemplateGroupClass)(int)this._CurrentTemplateGroup.GROUPCLASS;
                                AddSourceDetail(docSubj, atmSUBJ, tmplClass);
                                atmSUBJ.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;
                            }
                        }
                    }
                    // Appended after every secondary event the loop produced.
                    this.WorkingEvents.Add(mainAtmEVT);
                }
            }
        }

        /// <summary>
        /// Build an alternate main event of the given type and apply all document subjects to it.
        /// </summary>
        /// <param name="eMainEventMode"></param>
        /// <param name="EventTypeCode"></param>
        private void BuildAlternateMainEvent(EMainEventMode eMainEventMode, long EventTypeCode)
        {
            AssertedTargetModelVM mainAtmEVT = null;
            // Main event(s) determined
            mainAtmEVT = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, EventTypeCode));
            // Unlike the primary path, this event is marked as not main and takes its date from
            // ApplyCommonEventDate and its place summary from the document. It is added without
            // any builder or result check.
            mainAtmEVT.IsMainEvent = false;
            ApplyCommonEventDate(mainAtmEVT, false);
            mainAtmEVT.PLACESUMMARY = _DocDataVM.PLACESUMMARY;
            mainAtmEVT.PLACEDETAIL = string.Empty;
            mainAtmEVT.DESCRIPTION = string.Empty;
            // Every subject, principal or not, is applied the same way, and the entry
            // ApplyPersonToEvent returns is not kept.
            foreach (DocumentSubjectModelVM docSubj in _DocDataVM.DocSubjects)
            {
                ApplyPersonToEvent(docSubj, mainAtmEVT, false);
            }
            this.WorkingEvents.Add(mainAtmEVT);
        }

        /// <summary>
        /// Fill out child events for a given subject.
        /// </summary>
        /// <param name="docSubj"></param>
        /// <param name="mainEvent"></param>
        private void FillSecondaryEvents(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent)
        {
            // Extract events not directly associated with document type.
            if (BuildBirthEvent(docSubj, mainEvent, false, out AssertedTargetModelVM birthATM))
            {
                this.WorkingEvents.Add(birthATM);
            }
            // Handle techique where birth event gets generated from death event's 'stated age'.
            else
            {
                // The stated-age fallback is tried only when no birth event was built directly, so
                // this method adds at most one birth event per subject.
                if (BuildBirthFromAgeAtDeathEvent(docSubj, mainEvent, out AssertedTargetModelVM stateAgeBirthEvent))
                {
                    this.WorkingEvents.Add(stateAgeBirthEvent);
                }
            }
            // Each builder below takes the same main event as context. Every event reported as
            // built is appended in this fixed order, which becomes its order in WorkingEvents.
            if (BuildDeathEvent(docSubj, mainEvent, false, out AssertedTargetModelVM deathATM))
            {
                this.WorkingEvents.Add(deathATM);
            }
            if (BuildResidenceEvent(docSubj, mainEvent, false, out AssertedTargetModelVM resATM))
            {
                this.WorkingEvents.Add(resATM);
            }
            // Otherwise check for previous residence
            else
            {
                // A previous residence is tried only when no current residence was built; the 1935
                // residence below is checked regardless.
                if (BuildPrevResidenceEvent(docSubj, mainEvent, out AssertedTargetModelVM prevResATM))
                {
                    this.WorkingEvents.Add(prevResATM);
                }
            }
            if (Build1935ResidenceEvent(docSubj, mainEvent, out AssertedTargetModelVM res35ATM))
            {
                this.WorkingEvents.Add(res35ATM);
            }
            if (BuildOccupationEvent(docSubj, mainEvent, out AssertedTargetModelVM occATM))
            {
                this.WorkingEvents.Add(occATM);
            }
            if (BuildPhysicalDescEvent(docSubj, mainEvent, out AssertedTargetModelVM physATM))
            {
                this.WorkingEvents.Add(physATM);
            }
            if (BuildReligionEvent(docSubj, mainEvent, false, out AssertedTargetModelVM relATM))
            {
                this.WorkingEvents.Add(relATM);
            }
            if (BuildNaturalizationEvent(docSubj, mainEvent, false, out AssertedTargetModelVM natATM))
            {
                this.WorkingEvents.Add(natATM);
            }
            if (BuildImmigrationEvent(docSubj, mainEvent, false, out AssertedTargetModelVM immATM))
            {
                this.WorkingEvents.Add(immATM);
            }
            if (BuildDeathOnVoyageEvent(docSubj, mainEvent, out AssertedTargetModelVM deathVoyageATM))
            {
                this.WorkingEvents.Add(deathVoyageATM);
            }
            // Death by burial is tried independently of the death event above, so both can be
            // added for the same subject.
            if (BuildDeathByBurialEvent(docSubj, mainEvent, out AssertedTargetModelVM desthBurialATM))
            {
                this.WorkingEvents.Add(desthBurialATM);
            }
            if (BuildBurialEvent(docSubj, mainEvent, false, out AssertedTargetModelVM burialATM))
            {
                this.WorkingEvents.Add(burialATM);
            }
            if (BuildFuneralEvent(docSubj, mainEvent, false, out AssertedTargetModelVM funeralATM))
            {
                this.WorkingEvents.Add(funeralATM);
            }
            if (BuildMilitaryServiceEvent(docSubj, mainEvent, false, out AssertedTargetModelVM militaryATM))
            {
                this.WorkingEvents.Add(militaryATM);
            }
            if (BuildSSDIEvent(docSubj, mainEvent, false, out AssertedTargetModelVM ssdiATM))
            {
                this.WorkingEvents.Add(ssdiATM);
            }

        }

        #endregion

        #region Ask User to Select which events are to be applied

        /// <summary>
        /// Prompt user to accept main event when prior event already exists.
        /// </summary>
        /// <param name="newATM">New event that could overwrite existing</param>
        /// <param name="overwrite">Indicate whether new event overwrites existing event</param>
        /// <param name="cancel">Indicate whether to process associative events</param>
        /// <returns>Indicate whether to add new event to output (in which case new event is best version)</returns>
        private bool AskEventOverride(AssertedTargetModelVM newATM, AssertedTargetModelVM existingATM, out bool overwrite, out bool cancel)
        {
            cancel = false;
            // Once the user has chosen SameForAll, later calls return the stored answers without a
            // dialog and report cancel as false.
            if (this.UseSameOverrideForAll == true)
            {
                overwrite = this.FixedOverride;
                return this.FixedResult;
            }
            bool addNew;
            // Modal dialog owned by the application's main window, comparing the new and existing
            // events for newATM's AssertType. It needs Application.Current and its MainWindow to
            // be available.
            ATMOverrideView aov = new ATMOverrideView(newATM, existingATM, newATM.AssertType);
            aov.Owner = System.Windows.Application.Current.MainWindow;
            aov.ShowDialog();
            overwrite = aov.Overwrite;
            addNew = aov.AddNew;
            cancel = aov.Cancelled;
            // The answers are stored on every call, but they are reused only when SameForAll was
            // chosen.
            this.UseSameOverrideForAll = aov.SameForAll;
            this.FixedOverride = overwrite;
            this.FixedResult = addNew;
            // Owner is detached before the dialog closes; all answers were already read, so
            // closing does not change them.
            aov.Owner = null;
            aov.Close();

            return addNew;
        }

        /// <summary>
        /// Check for a second candidate / event of the same type and same date (like birth, burial).
        /// If there is another spouse and this event in question refers to, say the sibling to the wife, and vice versa
        /// (the event as per user desire is not yet in the list of keepers), and the dates match, don't
        /// allow user to unselect this event.
        /// </summary>
        /// <param name="docEvtIdx"></param>
        /// <param name="cEvtIdx"></param>
        /// <returns></returns>
        private bool CheckForAddtlCandidateEvent(int docEvtIdx, int cEvtIdx)
        {
            long? evtTypeNeedle;
            long? evtTypeHaystack;
            // Scans every other candidate for one that shares the document event's type and
            // exactly the same TargetDATE text (string == is ordinal and case-sensitive). It then
            // looks for a SUBJECT1ID shared between that candidate and candidate cEvtIdx.
            for (int cIndex = 0; cIndex < this.CandidateEvents.Count; cIndex++)
            {
                // The needle and haystack variables are reused for subject ids further down, so
                // they are reloaded on each pass.
                evtTypeNeedle = this._DocDataVM.Events[docEvtIdx].TargetTypeCode;
                evtTypeHaystack = this.CandidateEvents[cIndex].TargetTypeCode;
                if (evtTypeNeedle == evtTypeHaystack)
                {
                    if (this._DocDataVM.Events[docEvtIdx].TargetDATE == this.CandidateEvents[cIndex].TargetDATE)
                    {
                        if (cEvtIdx != cIndex)
                        {
                            // Example: document event Birth "1900", candidate 0 with subjects 5
                            // and 7, candidate 1 with subject 7. For cEvtIdx 0, subject 5 finds
                            // nothing, subject 7 matches in candidate 1, and true is returned.
                            int matchedRelationships = 0;
                            foreach (AssertedTargetModelVM oldSubs in this.CandidateEvents[cEvtIdx].SubGroups)
                            {
                                foreach (AssertedTargetModelVM newSubs in this.CandidateEvents[cIndex].SubGroups)
                                {
                                    evtTypeHaystack = newSubs.SUBJECT1ID;
                                    evtTypeNeedle = oldSubs.SUBJECT1ID;
                                    // Nullable comparison, so two null SUBJECT1ID values also
                                    // count as a match.
                                    if (evtTypeNeedle == evtTypeHaystack)
                                    {
                                        matchedRelationships += 1;
                                        // check for match and prevent deselection if so.
                                        break;
                                    }
                                }
                                // A single shared subject is enough; the break only ends the inner
                                // scan over the other candidate.
                                if (matchedRelationships > 0)
                                {
                                    return true;
                                }
                            }
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Determine whether event is in use.  Always set first highest ranked event to true.  Based on person(s) linked to
        /// document from existing document events and in candidate event.
        /// </summary>
        /// <param name="cEvtIdx"></param>
        /// <param name="currentEventIndex"></param>
        /// <returns></returns>
        private bool EventInUse(int cEvtIdx, out long? currentEventIndex)
        {
            AssertedTargetModelVM candidateEvent = this.CandidateEvents[cEvtIdx];
            currentEventIndex = null;
            // With no existing document events nothing can be in use, and currentEventIndex stays
            // null.
            if (this._DocDataVM.Events.Count > 0)
            {
                for (int exEvtIndx = 0; exEvtIndx < this._DocDataVM.Events.Count; exEvtIndx++)
                {
                    AssertedTargetModelVM existingEvent = this._DocDataVM.Events[exEvtIndx];
                    long? candEvtTypeCode = candidateEvent.TargetTypeCode;
                    long? existEvtTypeCode = existingEvent.TargetTypeCode;
                    // Only existing events of the candidate's type are examined. An existing event
                    // is skipped when CheckForAddtlCandidateEvent finds another same-type,
                    // same-date candidate sharing a subject with this one.
                    if (candEvtTypeCode == existEvtTypeCode)
                    {
                        if (!CheckForAddtlCandidateEvent(exEvtIndx, cEvtIdx))
                        {
                            // subs counts matched principal pairs for this existing event only; it
                            // restarts at zero for each existing event.
                            int subs = 0;
                            int principals = 0;
                            foreach (AssertedTargetModelVM atm in candidateEvent.SubGroups)
                            {
                                if (atm.ISPRINCIPAL == true)
                                    principals += 1;
                            }
                            foreach (AssertedTargetModelVM existSubGrpEvt in existingEvent.SubGroups)
                            {
                                foreach (AssertedTargetModelVM candSubGrpEvt in candidateEvent.SubGroups)
                                {
                                    // With principals, only principal-to-principal matches on
                                    // SUBJECT1ID count, and the event is in use once all
                                    // principals match or more than one does. For example, one
                                    // principal needs one match, two principals 3 and 4 need both,
                                    // and three principals need only two.
                                    if (principals > 0)
                                    {
                                        candEvtTypeCode = candSubGrpEvt.SUBJECT1ID;
                                        existEvtTypeCode = existSubGrpEvt.SUBJECT1ID;
                                        if (candEvtTypeCode == existEvtTypeCode && candSubGrpEvt.ISPRINCIPAL == true && existSubGrpEvt.ISPRINCIPAL == true)
                                        {
                                            ++subs;
                                            if (principals == subs || subs > 1)
                                            {
                                                // currentEventIndex receives the position of the
                                                // matching event in _DocDataVM.Events.
                                                currentEventIndex = exEvtIndx;
                                                return true;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Without any principals in the candidate, a single shared
                                        // SUBJECT1ID marks the event as in use.
                                        candEvtTypeCode = candSubGrpEvt.SUBJECT1ID;
                                        existEvtTypeCode = existSubGrpEvt.SUBJECT1ID;
                                        if (candEvtTypeCode == existEvtTypeCode)
                                        {
                                            currentEventIndex = exEvtIndx;
                                            return true;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                return false;
            }
            return false;
        }

        #endregion

        #region Get generic detail string values

        /// <summary>
        /// Name as it appears at time of event.  Does Correct Content Directory use.
        /// </summary>
        /// <returns></returns>
        public string GetNameUsedDetail(DocumentSubjectModelVM docSubj, out string surname, out string givenname,
            out string prefix, out string suffix)
        {
            // The out parts come from ContentDir's actual-name fields for docSubj. The returned
            // full name is built separately from the four ACTUALNAME values on the
            // subject-document link, so the two can differ. ContentDir must already be built for
            // docSubj.
            surname = GetDetailStringValue(docSubj, ContentDir.ActualSurname, PERSONDETAILREFVIEW.SURNAME_RECORD);
            givenname = GetDetailStringValue(docSubj, ContentDir.ActualGiven, PERSONDETAILREFVIEW.GIVEN_RECORD);
            prefix = GetDetailStringValue(docSubj, ContentDir.ActualTitle, PERSONDETAILREFLOOKUP.PREFIXDETAILINFOTYPE);
            suffix = GetDetailStringValue(docSubj, ContentDir.ActualSuffix, PERSONDETAILREFLOOKUP.SUFFIXDETAILINFOTYPE);
            return _dataService.BuildFullName(docSubj.SUBJDOCLINK.ACTUALNAME1, docSubj.SUBJDOCLINK.ACTUALNAME2,
                docSubj.SUBJDOCLINK.ACTUALNAME3, docSubj.SUBJDOCLINK.ACTUALNAME4, (ESubjectType)docSubj.Subject.SUBJECTTYPE);
        }
        /// <summary>
        /// Page, line and column each read one ContentDir field for docSubj and return it trimmed.
        /// They fill the participant entries in BuildEventsForPrimarySubjects.
        /// </summary>
        private string GetPageDetail(DocumentSubjectModelVM docSubj)
        {
            return GetDetailStringValue(docSubj, ContentDir.Page, PERSONDETAILREFVIEW.RECORDPAGE_RECORD).Trim();
        }
        private string GetLineDetail(DocumentSubjectModelVM docSubj)
        {
            return GetDetailStringValue(docSubj, ContentDir.Line, PERSONDETAILREFVIEW.LINENUM_RECORD).Trim();
        }
        private string GetColumnDetail(DocumentSubjectModelVM docSubj)
        {
            return GetDetailStringValue(docSubj, ContentDir.Column, PERSONDETAILREFVIEW.COLUMNNUM_RECORD).Trim();
        }

        /// <summary>
        /// Prefers the gender detail recorded for this document. It falls back to the subject's SEX
        /// only when that detail is null or empty and the subject exists, so the result can still
        /// be null or empty.
        /// </summary>
        public string GetSexDetail(DocumentSubjectModelVM docSubj)
        {
            string sexCode = GetDetailStringForInfoType(docSubj, PERSONDETAILREFVIEW.GENDER_RECORD);
            if (string.IsNullOrEmpty(sexCode) && docSubj.Subject != null)
                sexCode = docSubj.Subject.SEX;
            return sexCode;
        }

        /// <summary>
        /// Normalises marital status by its uppercased first letter: M gives Married, S gives
        /// Single, W gives a widow form and D gives Divorced. Any other first letter returns the
        /// trimmed original text, and null stays null.
        /// </summary>
        private string GetMaritalStatusDetail(DocumentSubjectModelVM docSubj)
        {
            string sex = GetSexDetail(docSubj) ?? "";
            string mstr = GetDetailStringValue(docSubj, ContentDir.MaritalStatus, PERSONDETAILREFVIEW.MARITALSTATUS_RECORD);
            string initial = "";
            if (!string.IsNullOrEmpty(mstr))
            {
                mstr = mstr.Trim();
                if (mstr.Length > 0)
                    initial = mstr.Substring(0, 1).ToUpper();
            }
            if (string.Compare(initial, "M", false) == 0)
                mstr = "Married";
            else if (string.Compare(initial, "S", false) == 0)
                mstr = "Single";
            else if (string.Compare(initial, "W", false) == 0)
            {
                // The sex test is case-sensitive: "M..." gives Widower, "F..." gives Widow, and
                // anything else, including a lower-case "female", gives Widowed.
                if (sex.StartsWith("M"))
                    mstr = "Widower";
                else if (sex.StartsWith("F"))
                    mstr = "Widow";
                else
                    mstr = "Widowed";
            }
            else if (string.Compare(initial, "D", false) == 0)
                mstr = "Divorced";
            return mstr;
        }

        /// <summary>
        /// Returns age text for docSubj, read according to the document template. It loads the
        /// current document and subject when they are unset.
        /// </summary>
        public string GetAge(DocumentSubjectModelVM docSubj)
        {
            if (this._DocDataVM == null)
                this._DocDataVM = _dataService.GetCurrentDocument();
            if (this._SubjDataVM == null)
                this._SubjDataVM = _dataService.GetCurrentSubject();
            // Unlike the main loop, this rebuilds ContentDir only when it is missing or flagged,
            // and does not flag it afterwards. A directory built here stays in use for later calls
            // until something sets NeedsReset.
            if (ContentDir == null || ContentDir.NeedsReset == true)
            {
                ContentDir = new DocContentDir();
                ContentDir.BuildContentDirectory(ESubjectType.Person, docSubj, _DocDataVM);
            }
            string ageStr = "";

            switch (_DocDataVM.TEMPLATECODE)
            {
                // These two templates read the age-at-next-birthday field; the next three read the
                // rounded-down age field.
                case 50922030587998642:
                case 76253058399989489:
                    ageStr = GetDetailStringValue(docSubj, ContentDir.AgeNxt, PERSONDETAILREFVIEW.AGEATNEXTBIRTHDAY);
                    break;
                case 50922030587784804:
                case 50922030589447752:
                case 50922030589368577:
                    ageStr = GetDetailStringValue(docSubj, ContentDir.Age5, PERSONDETAILREFVIEW.AGEROUNDEDDOWN);
                    break;
                case 183102457633775115:
                case 183216772826641841:      // city dir
                case 183277367159318549:       // county dir
                case 183276239531258306:       // old house dir with age: x y or x m
                case 333719193599435169:      // retail dir with financial data
                case 183277409255823024:      // new,mkted house dir-age: x y or x m
                    // Directory templates combine years and months. "34" and "6" give "34 Y 6 M";
                    // "" and "6" give "6 M" after the trim; "34" and "" give "34 Y". A non-numeric
                    // year such as "abt 30" is kept without a unit.
                    string ageY = GetDetailStringValue(docSubj, ContentDir.AgeYears, PERSONDETAILREFVIEW.DIR_AGEYEARS).Trim();
                    string ageM = GetDetailStringValue(docSubj, ContentDir.AgeMonths, PERSONDETAILREFVIEW.DIR_AGEMONTHS).Trim();
                    StringBuilder age = new StringBuilder();
                    age.Append(ageY);
                    int ydummy;
                    if (int.TryParse(ageY, out ydummy))
                        age.Append(" Y ");
                    else if (!string.IsNullOrEmpty(ageM))
                        age.Append("  ");
                    age.Append(ageM);
                    int mdummy;
                    if (int.TryParse(ageM, out mdummy))
                        age.Append(" M");
                    ageStr = age.ToString().Trim();
                    break;
                case 191228873866150243:
                    ageStr = GetDetailStringValue(docSubj, ContentDir.Age, PERSONDETAILREFVIEW.AGE_RECORD);
                    // When GetMonthNumByName yields a positive cb, the age becomes (3 - cb)
                    // months, with 12 added if negative. For example, cb 1 gives "2 M", cb 3 gives
                    // "0 M", and cb 6 gives -3 + 12 = "9 M". Otherwise the raw text passes
                    // through.
                    int cb = ClzDateResources.GetMonthNumByName(ageStr);
                    if (cb > 0)
                    {
                        int m = 3 - cb;
                        if (m < 0)
                            m = 12 + m;
                        ageStr = m.ToString() + " M";
                    }
                    break;
                default:
                    ageStr = GetDetailStringValue(docSubj, ContentDir.Age, PERSONDETAILREFVIEW.AGE_RECORD);
                    break;
            }

            // Every branch, including the directory and month cases, ends in CleanAgeStr.
            return CleanAgeStr(ageStr);
        }


        /// <summary>
        /// Takes raw age and converts to "estimated birth date", using document event self year as base.
        /// </summary>
        /// <param name="docSubj"></param>
        /// <param name="srcEvent"></param>
        /// <param name="birthMonth"></param>
        /// <returns></returns>
        private string GetAgeDetail(DocumentSubjectModelVM docSubj, AssertedTargetModelVM srcEvent, string birthMonth, out string estBirthDate, out string Tip, out string ErrorString)
        {
            // No "independent" event exists for age.  It is associated with event from which it derives, but cannot exist without dependency.
            // Note: the event does not need to be age-based; e.g., can be included in index license.
            int eventSortYear = srcEvent.TargetSORTDATE;
            // A null template code becomes 0, which matches no case and takes the default branch.
            long templateCode = _DocDataVM.TEMPLATECODE.GetValueOrDefault();
            estBirthDate = "";
            // GetAge resolves the template-specific age and rebuilds ContentDir when needed, so
            // the ContentDir read in the draft branch below is available.
            string ageStr = GetAge(docSubj);
            ErrorString = "";
            string eventDate = srcEvent.TargetDATE;

            // Every branch sets Tip. All but the month case derive estBirthDate through
            // EstBirthFromAge, using a flag pair specific to the template group: (false, true) for
            // the next-birthday templates, (true, false) for the rounded ones, and (false, false)
            // otherwise.
            switch (templateCode)
            {
                case 50922030587998642:
                case 76253058399989489:
                    Tip = string.Format("Based on age at next birthday of {0} as of {1}.", ageStr, eventDate);
                    estBirthDate = EstBirthFromAge(ageStr, eventSortYear, birthMonth, out ErrorString, false, true);
                    break;
                case 50922030587784804:
                case 50922030589447752:
                case 50922030589368577:
                    Tip = string.Format("Based on age (rounded) of {0} as of {1}.", ageStr, eventDate);
                    estBirthDate = EstBirthFromAge(ageStr, eventSortYear, birthMonth, out ErrorString, true, false);
                    break;
                case 191228873866150243:      // Draft
                    // will return month name if exact; blank if not (will need help to derive age from DOB).
                    ageStr = GetDetailStringValue(docSubj, ContentDir.Age, PERSONDETAILREFVIEW.AGE_RECORD);
                    // This re-reads the raw age field, so the returned age is the original text,
                    // not the "n M" form GetAge produced. A positive cb gives a fixed-year
                    // estimate: cb below 4 uses 1950 and cb 4 or more uses 1949 (cb 2 gives 1950,
                    // cb 4 gives 1949). ErrorString stays empty on this path.
                    int cb = ClzDateResources.GetMonthNumByName(ageStr);
                    if (cb > 0)
                    {
                        if (4 - cb > 0)
                            estBirthDate = ClzDateResources.GetMonthAbbr(cb) + " 1950";
                        else
                            estBirthDate = ClzDateResources.GetMonthAbbr(cb) + " 1949";
                        Tip = string.Format("Based on age reported as month of birth in past year (from {0}): {1}.", eventDate, ageStr);
                    }
                    else
                    {
                        Tip = string.Format("Based on age: {0} as of {1}.", ageStr, eventDate);
                        estBirthDate = EstBirthFromAge(ageStr, eventSortYear, birthMonth, out ErrorString, false, false);
                    }
                    break;
                default:
                    Tip = string.Format("Based on age: {0} as of {1}.", ageStr, eventDate);
                    estBirthDate = EstBirthFromAge(ageStr, eventSortYear, birthMonth, out ErrorString, false, false);
                    break;
            }

            // Any EstBirthFromAge error replaces the returned age with "[Error]". estBirthDate and
            // Tip are still returned as computed.
            if (!string.IsNullOrEmpty(ErrorString))
            {
                ageStr = "[Error]";
            }
            return ageStr;
        }


        #endregion
    }
}
