/*
 * Builds birth, death, burial, will and funeral events for a person subject of the current
 * document, either by filling in the caller's main event or by creating a new event for the
 * document. Each builder returns false at once for non-person subjects, and also when the main
 * event already has its type and reuse was not asked for. Otherwise it gathers a date and place
 * from the subject's details, falling back from a full date to day, month and year parts and from
 * a place name to a document-level place. If a date, a place or reuse is present, it fills the
 * event, attaches the person through ApplyPersonToEvent, and sets role, remarks, page, age and
 * source detail. All builders read the shared _DocDataVM and _CurrentTemplateGroup; true means
 * newEvent was set.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.DataService
{
    public partial class EventService : IEventService
    {
        /// <summary>
        /// Accepts a principal doc subject and builds a new event if the subject is a person and only has birth info.
        /// but no other events.
        /// </summary>
        /// <param name="docSubj"></param>
        /// <param name="mainEvent"></param>
        /// <param name="UseMainEvent"></param>
        /// <param name="newEvent"></param>
        /// <returns></returns>
        private bool BuildBirthEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent,
            bool UseMainEvent, out AssertedTargetModelVM newEvent)
        {
            // The out value is cleared first so every early return below leaves newEvent null.
            newEvent = null;
            if (docSubj.Subject.SUBJECTTYPE != ETARGETTYPES.Person) //Person
                return false;

            // Read once here and handed to AddSourceDetail at the end; the integer GROUPCLASS is
            // cast straight to the enum.
            ETemplateGroupClass templateClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            string EstDate = "";
            string tip = "";

            // A main event that is already a birth is not duplicated; it is only updated when the
            // caller asks to reuse it.
            if (mainEvent != null && mainEvent.TargetTypeCode == Data.ETypesOfStandardEvent.Birth && !UseMainEvent)
                return false;

            //get vals from docSubj 
            bool birthChanges = DetailValueChanged(docSubj, ContentDir.BirthDate);
            // Trimmed so a whitespace-only detail counts as empty and triggers the day/month/year
            // fallback below.
            string dateVal = GetDetailStringValue(docSubj, ContentDir.BirthDate, EINFOTYPES.BirthDate).Trim();

            //Birthplace is the branched more complex method of manually adding? any? doc subj "Birth place details"?
            //That manual overrides the main edocument PlaceSummary
            //Else if we have nothing in the birthplace details subjectveent
            //, we take the Places from the docSubject and make sure they are added if not already
            string placeVal = GetBirthPlaceDetails(docSubj);
            // Stays empty when explicit birth place details were found, so PLACEDETAIL then
            // carries only the extended directions, if any.
            string placeDetail = "";
            if (string.IsNullOrEmpty(placeVal))
            {
                // The flag tells the summary builder whether the main event is itself a birth;
                // placeChanges is OR'd in so an edited place also marks the event as changed.
                placeVal = BuildDocSubjPlaceSummary(docSubj, EINFOTYPES.BirthPlaceGeneral, mainEvent?.TargetTypeCode == Data.ETypesOfStandardEvent.Birth, out placeDetail, out var placeChanges);
                birthChanges |= placeChanges;
            }
            // Extended directions are put in front of any place detail, e.g. "north of creek" and
            // "Main St" give "north of creek, Main St".
            string placeInfAdd = GetDetailStringForInfoType(docSubj, EINFOTYPES.DirectionsExtended).Trim();
            if (!string.IsNullOrEmpty(placeInfAdd))
            {
                if (!string.IsNullOrEmpty(placeDetail))
                    placeDetail = $"{placeInfAdd}, {placeDetail}";
                else
                    placeDetail = placeInfAdd;
            }

            string monthVal = "";
            // yearVal starts as the full date so that a non-empty full date skips the estimation
            // branch; monthVal stays empty unless parts are read.
            string yearVal = dateVal;
            string newdate = dateVal;
            if (string.IsNullOrEmpty(dateVal))
            {
                // || short-circuits, so once a change is found the remaining part checks are not
                // called.
                birthChanges = birthChanges || DetailValueChanged(docSubj, ContentDir.BirthDay) || DetailValueChanged(docSubj, ContentDir.BirthMonth) || DetailValueChanged(docSubj, ContentDir.BirthYear);
                //That didn't find, so now we fall back to day month year
                string dayVal = GetDetailStringValue(docSubj, ContentDir.BirthDay, EINFOTYPES.BirthDay).Trim();
                monthVal = GetDetailStringValue(docSubj, ContentDir.BirthMonth, EINFOTYPES.BirthMonth).Trim();
                yearVal = GetDetailStringValue(docSubj, ContentDir.BirthYear, EINFOTYPES.BirthYear).Trim();

                // Only outer spaces are trimmed: day "", month "May", year "1880" gives "May
                // 1880", but a missing month gives "3  1880" with two spaces.
                newdate = $"{dayVal} {monthVal} {yearVal}".Trim();
            }
            //Estimate alternative
            if (string.IsNullOrEmpty(yearVal))
            {
                // Without a main event no estimate is made, so newdate may still hold a day and
                // month with no year, or be empty.
                if (mainEvent != null)
                {
                    var useDate = mainEvent.DocDateForEvent;
                    // Fills EstDate and tip from the subject's age and the main event, with the
                    // month passed in; a non-empty errorMessage aborts the build.
                    GetAgeDetail(docSubj, mainEvent, monthVal, out EstDate, out tip, out var errorMessage);

                    //Add validation
                    if (!string.IsNullOrEmpty(errorMessage))
                    {
                        // In silent mode the error is only logged; either way the method returns
                        // false with newEvent still null.
                        if (!SilentMode)
                            _dialogService.ShowErrorMessage($"An error occured while estimating the birth date of {docSubj.NAME}." + Environment.NewLine + errorMessage,
                                "Birthdate Estimation Error", null);
                        LogUtil.Log($"Error getting estimated birthdate: {errorMessage}", ELogPriority.Error);
                        return false;
                    }
                }
                // An empty estimate leaves newdate as built from the parts.
                if (!string.IsNullOrEmpty(EstDate))
                    newdate = EstDate;
            }
            else //We have an actual date, which may trump one that would be estimated
            {
                tip = string.Format("Based on reported date.");
            }


            //If there's no specified date at all. ANY EventLocation must be present.
            //If there is an address line, we'll use that for place
            if (!string.IsNullOrEmpty(newdate) || !string.IsNullOrEmpty(placeVal) || UseMainEvent)
            {
                // When UseMainEvent is true but mainEvent is null, the else branch creates a new
                // event, possibly with an empty date and place, because the outer test passed on
                // UseMainEvent alone.
                if (UseMainEvent && mainEvent != null)
                {
                    // Same object as mainEvent, so every assignment below changes the caller's
                    // main event directly.
                    newEvent = mainEvent;
                    // Existing date and place on the main event are kept when the new values are
                    // empty.
                    if (!string.IsNullOrEmpty(newdate))
                    {
                        // FormatDate returns the display text and gives the numeric sort key
                        // through sortDate.
                        newEvent.TargetDATE = FormatDate(newdate, out var sortDate, out _);
                        newEvent.TargetSORTDATE = sortDate;
                    }
                    if (!string.IsNullOrEmpty(placeVal))
                        newEvent.PLACESUMMARY = placeVal;
                    if (!string.IsNullOrEmpty(placeDetail))
                        newEvent.PLACEDETAIL = placeDetail;
                    // Change flags already on the main event are kept and combined with the birth
                    // changes.
                    newEvent.HadChanges = mainEvent.HadChanges | birthChanges;
                    // The document counts as prime source only when its template is the birth
                    // vital record.
                    newEvent.PrimeSource = _DocDataVM.TEMPLATECODE == Data.EKnownTemplates.VitalRecord_Birth;
                }
                else
                {
                    // A new birth event tied to the current document, marked as not the main
                    // event.
                    newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, Data.ETypesOfStandardEvent.Birth));
                    newEvent.TargetDATE = FormatDate(newdate, out var sortDate, out _);
                    newEvent.TargetSORTDATE = sortDate;
                    newEvent.PLACESUMMARY = placeVal;
                    newEvent.PLACEDETAIL = placeDetail;
                    newEvent.HadChanges = birthChanges;
                    newEvent.IsMainEvent = false;
                }
                // Description is cleared and the estimation tip stored for both reused and new
                // events.
                newEvent.DESCRIPTION = "";
                newEvent.TIP = tip;

                // Returns the subject entry on the event that receives role, remarks, page and
                // source fields below.
                var subject = ApplyPersonToEvent(docSubj, newEvent);
                // On a new event the subject is made principal and any role set by
                // ApplyPersonToEvent is replaced with Principal.
                if (!UseMainEvent)
                {
                    subject.ISPRINCIPAL = true;
                    if (!UseMainEvent || string.IsNullOrEmpty(subject.Role1))
                    {
                        subject.Role1 = "Principal";
                        subject.ROLE1CODE = ERoles.Principal;
                    }
                }
                //Get remarks, page, line and column.
                subject.REMARKS = GetRemarksDetail(docSubj);
                subject.Page = GetPageDetail(docSubj);
                subject.Line = GetLineDetail(docSubj);
                subject.Column = GetColumnDetail(docSubj);

                //There will never be an age at birth.
                if (subject.ISPRINCIPAL)
                    subject.AGE = string.Empty;
                else
                    subject.AGE = GetAge(docSubj);
                // Set after the age choice above, so a subject not yet principal on a reused main
                // event keeps its computed age before becoming principal here.
                subject.ISPRINCIPAL = true; //To make up for a missed template.
                AddSourceDetail(docSubj, subject, templateClass);

                // Source detail comments are copied from the document description.
                subject.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                return true;
            }

            // Reached when there is no date, no place and no reuse request.
            return false;
        }

        /// <summary>
        /// This method should only be called when no Birth Event is already found.
        /// </summary>
        /// <param name="docSubj"></param>
        /// <param name="newEvent"></param>
        /// <returns></returns>
        private bool BuildBirthFromAgeAtDeathEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent,
            out AssertedTargetModelVM newEvent)
        {
            newEvent = null;
            if (docSubj.Subject.SUBJECTTYPE != ETARGETTYPES.Person) //Person
                return false;


            // Template class is passed to AddSourceDetail, as in the other builders.
            ETemplateGroupClass templateClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            //Try to get a date of death
            string DDeathVal = GetDetailStringValue(docSubj, ContentDir.DeathDate, EINFOTYPES.DeathDate).Trim();
            // Unlike BuildBirthEvent there is no reuse option: a main event that is already a
            // birth always ends this method.
            if (mainEvent != null && mainEvent.TargetTypeCode == Data.ETypesOfStandardEvent.Birth)
                return false;

            string message = "";
            // tdate is the yyyymmdd integer handed to EstBirthFromAge.
            int tdate = 0;
            if (!string.IsNullOrEmpty(DDeathVal))
            {
                // The full death date is reformatted and its sort key taken into tdate; if
                // FormatDate returns empty text, the parts below are used instead.
                DDeathVal = FormatDate(DDeathVal, out tdate, out message);
            }
            if (string.IsNullOrEmpty(DDeathVal))
            {
                var day = GetDetailStringValue(docSubj, ContentDir.DeathDay, EINFOTYPES.DeathDay).Trim();
                var month = GetDetailStringValue(docSubj, ContentDir.DeathMonth, EINFOTYPES.DeathMonth).Trim();
                var year = GetDetailStringValue(docSubj, ContentDir.DeathYear, EINFOTYPES.DeathYear).Trim();

                int t1 = 0;
                // int.TryParse sets the out value to 0 when parsing fails, so a missing or
                // non-numeric part adds nothing.
                int.TryParse(day, out t1);
                int t2 = 0;
                int.TryParse(month, out t2);
                int t3 = 0;
                int.TryParse(year, out t3);

                // Day 3, month 7, year 1890 gives 18900703; no day gives 18900700, and no parts at
                // all give 0.
                tdate = t3 * 10000 + t2 * 100 + t1;
            }
            //Important - this must NOT be an estimated date
            //If/When it is, we will take the est date and attempt to run a ton more code that will not work, as date est cannot estimate an est date.
            //Should either use a separate estimator, or a flag from the GetDetailStringValue (detect non native event detail)
            var tAge = GetDetailStringValue(docSubj, ContentDir.AgeAtDeath, EINFOTYPES.AgeAtDeath).Trim();
            var popup = "";
            // Estimates a birth date from the age at death and the death date key; an empty result
            // means no event is built.
            var DBirthVal = EstBirthFromAge(tAge, tdate, "", out popup, false, false);

            // Only explicit birth place details are used here; there is no fallback to the
            // document place summary as in BuildBirthEvent.
            string placeVal = GetBirthPlaceDetails(docSubj);

            // A place alone is not enough: an event is created only when a birth date was
            // estimated.
            if (!string.IsNullOrEmpty(DBirthVal))
            {
                // HadChanges, IsMainEvent and TIP are not set on this event, unlike in
                // BuildBirthEvent.
                newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, Data.ETypesOfStandardEvent.Birth));
                newEvent.TargetDATE = FormatDate(DBirthVal, out var sortDate, out _);
                newEvent.TargetSORTDATE = sortDate;
                newEvent.PLACESUMMARY = placeVal;
                newEvent.PLACEDETAIL = "";
                newEvent.DESCRIPTION = "";

                var subject = ApplyPersonToEvent(docSubj, newEvent);
                subject.ISPRINCIPAL = true;
                // The Principal role is set only when ApplyPersonToEvent left no role.
                if (string.IsNullOrEmpty(subject.Role1))
                {
                    subject.Role1 = "Principal";
                    subject.ROLE1CODE = ERoles.Principal;
                }

                //Get remarks, page, line and column.
                subject.REMARKS = GetRemarksDetail(docSubj);
                subject.Page = GetPageDetail(docSubj);
                subject.Line = GetLineDetail(docSubj);
                subject.Column = GetColumnDetail(docSubj);

                subject.ISPRINCIPAL = true; //To make up for a missed template.
                subject.AGE = $""; //Person's age at the time of death is impossible to know without reconciling DOB, which is what we're trying to calc here.
                AddSourceDetail(docSubj, subject, templateClass);

                subject.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                return true;
            }
            return false;
        }

        private bool BuildDeathEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent,
            bool UseMainEvent, out AssertedTargetModelVM newEvent)
        {
            // The out value is cleared first so every early return leaves newEvent null.
            newEvent = null;
            if (docSubj.Subject.SUBJECTTYPE != ETARGETTYPES.Person) //Person
                return false;

            ETemplateGroupClass templateClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            // A main event that is already a death is updated only on reuse, never duplicated.
            if (mainEvent != null && mainEvent.TargetTypeCode == Data.ETypesOfStandardEvent.Death && !UseMainEvent)
                return false;

            //get vals from docSubj 
            bool dethChanges = DetailValueChanged(docSubj, ContentDir.DeathDate);
            string dateVal = GetDetailStringValue(docSubj, ContentDir.DeathDate, EINFOTYPES.DeathDate).Trim();
            // The death place name is not trimmed and goes into PLACEDETAIL, not PLACESUMMARY.
            string placeVal = GetDetailStringValue(docSubj, ContentDir.DeathPlaceName, EINFOTYPES.DeathPlaceName);

            string placeDetail = "";
            // docPlace becomes PLACESUMMARY; its change flag is OR'd into dethChanges.
            string docPlace = BuildDocSubjPlaceSummary(docSubj, EINFOTYPES.DeathPlaceGeneral, mainEvent?.TargetTypeCode == Data.ETypesOfStandardEvent.Death, out placeDetail, out var placeChanges);
            dethChanges |= placeChanges;

            // The place name is put in front of the detail, e.g. "St Mary Hospital" and "Ward 3"
            // give "St Mary Hospital, Ward 3".
            if (!string.IsNullOrEmpty(placeVal))
            {
                if (!string.IsNullOrEmpty(placeDetail))
                    placeDetail = $"{placeVal}, {placeDetail}";
                else
                    placeDetail = placeVal;
            }

            string dayVal = "";
            string monthVal = "";
            string yearVal = "";
            string newdate = dateVal;
            if (string.IsNullOrEmpty(dateVal))
            {
                // Parts are checked for changes only when the full date is empty; the check stops
                // at the first change found.
                dethChanges = dethChanges || DetailValueChanged(docSubj, ContentDir.DeathDay) ||
                    DetailValueChanged(docSubj, ContentDir.DeathMonth) || DetailValueChanged(docSubj, ContentDir.DeathYear);
                dayVal = GetDetailStringValue(docSubj, ContentDir.DeathDay, EINFOTYPES.DeathDay).Trim();
                monthVal = GetDetailStringValue(docSubj, ContentDir.DeathMonth, EINFOTYPES.DeathMonth).Trim();
                yearVal = GetDetailStringValue(docSubj, ContentDir.DeathYear, EINFOTYPES.DeathYear).Trim();

                // Parts are joined with spaces; only outer spaces are trimmed.
                newdate = $"{dayVal} {monthVal} {yearVal}".Trim();
            }

            // Gated on docPlace, so a death place name with no place summary is not enough to
            // build an event.
            if (!string.IsNullOrEmpty(newdate) || !string.IsNullOrEmpty(docPlace) || UseMainEvent)
            {
                #region Triage and build new event
                if (UseMainEvent && mainEvent != null)
                {
                    newEvent = mainEvent;
                    if (!string.IsNullOrEmpty(newdate))
                    {
                        newEvent.TargetDATE = FormatDate(newdate, out var sortDate, out _);
                        newEvent.TargetSORTDATE = sortDate;
                    }
                    if (!string.IsNullOrEmpty(docPlace))
                        newEvent.PLACESUMMARY = docPlace;
                    if (!string.IsNullOrEmpty(placeDetail))
                        newEvent.PLACEDETAIL = placeDetail;
                    newEvent.HadChanges = mainEvent.HadChanges | dethChanges;
                    // Prime source only when the document template is the death vital record.
                    newEvent.PrimeSource = _DocDataVM.TEMPLATECODE == Data.EKnownTemplates.VitalRecord_Death;
                }
                else
                {
                    // New death event for the current document, not marked as the main event.
                    newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, Data.ETypesOfStandardEvent.Death));
                    newEvent.TargetDATE = FormatDate(newdate, out var sortDate, out _);
                    newEvent.TargetSORTDATE = sortDate;
                    newEvent.PLACESUMMARY = docPlace;
                    newEvent.PLACEDETAIL = placeDetail;
                    newEvent.HadChanges = dethChanges;
                    newEvent.IsMainEvent = false;
                }
                newEvent.DESCRIPTION = "";
                #endregion
                var subject = ApplyPersonToEvent(docSubj, newEvent);
                subject.ISPRINCIPAL = true;
                // New events always get the Deceased role; a reused main event keeps any role
                // already set.
                if (!UseMainEvent || string.IsNullOrEmpty(subject.Role1))
                {
                    subject.Role1 = "Deceased";
                    subject.ROLE1CODE = Data.ERoles.Deceased;
                }

                //Get remarks, page, line and column.
                subject.REMARKS = GetRemarksDetail(docSubj);
                subject.Page = GetPageDetail(docSubj);
                subject.Line = GetLineDetail(docSubj);
                subject.Column = GetColumnDetail(docSubj);

                var causeDeath = GetDetailStringValue(docSubj, ContentDir.CauseOfDeath, EINFOTYPES.CauseOfDeath);
                var conCauseDeath = GetDetailStringValue(docSubj, ContentDir.ContribCauseDeath, EINFOTYPES.ContribCauseDeath);
                // A contributing cause is appended in parentheses; with an empty primary cause the
                // text starts with a space, e.g. " (Contributing cause: X)".
                if (!string.IsNullOrEmpty(conCauseDeath))
                    causeDeath = $"{causeDeath} (Contributing cause: {conCauseDeath})";
                subject.CAUSE = causeDeath;

                // Unlike the birth builder, the subject's age is always recorded.
                subject.AGE = GetAge(docSubj);

                AddSourceDetail(docSubj, subject, templateClass);

                subject.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                return true;
            }

            return false;
        }

        private bool BuildBurialEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent,
            bool UseMainEvent, out AssertedTargetModelVM newEvent)
        {
            // The out value is cleared first so every early return leaves newEvent null.
            newEvent = null;
            if (docSubj.Subject.SUBJECTTYPE != ETARGETTYPES.Person) //Person
                return false;

            // Only the principal subject of the document can get a burial event.
            if (!docSubj.SUBJDOCLINK.ISPRINCIPALSUBJECT)
                return false;

            ETemplateGroupClass templateClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            if (mainEvent != null && mainEvent.TargetTypeCode == Data.ETypesOfStandardEvent.Burial && !UseMainEvent)
                return false;

            //get vals from docSubj 
            string dateVal = GetDetailStringValue(docSubj, ContentDir.BurialDate, EINFOTYPES.BurialDate).Trim();
            string placeVal = GetDetailStringValue(docSubj, ContentDir.BurialPlaceName, EINFOTYPES.BurialPlaceName);

            string placeDetail = "";
            // The summary is built from residence info, and its change flag is discarded; this
            // builder never sets HadChanges.
            string docPlace = BuildDocSubjPlaceSummary(docSubj, EINFOTYPES.Residence, mainEvent?.TargetTypeCode == Data.ETypesOfStandardEvent.Burial, out placeDetail, out _);

            // For burial documents and gravestone inscriptions, a missing burial place name falls
            // back to the document-wide value for that info type.
            if ((_DocDataVM.EVENTTYPECODE == Data.ETypesOfStandardEvent.Burial || _DocDataVM.TEMPLATECODE == Data.EKnownTemplates.Inscriptions_Gravestone)
                && string.IsNullOrEmpty(placeVal))
                placeVal = GetCommonStringForInfoType(EINFOTYPES.BurialPlaceName);

            if (!string.IsNullOrEmpty(placeVal))
            {
                if (!string.IsNullOrEmpty(placeDetail))
                    placeDetail = $"{placeVal}, {placeDetail}";
                else
                    placeDetail = placeVal;
            }

            // For the same documents, an empty summary falls back to the document's own place
            // summary.
            if ((_DocDataVM.EVENTTYPECODE == Data.ETypesOfStandardEvent.Burial || _DocDataVM.TEMPLATECODE == Data.EKnownTemplates.Inscriptions_Gravestone)
                 && string.IsNullOrEmpty(docPlace))
                docPlace = _DocDataVM.PLACESUMMARY;

            // Gated on the burial place name, not on docPlace as in the death builder.
            if (!string.IsNullOrEmpty(dateVal) || !string.IsNullOrEmpty(placeVal) || UseMainEvent)
            {
                // On reuse the main event's HadChanges and PrimeSource are left as they were.
                if (UseMainEvent && mainEvent != null)
                {
                    newEvent = mainEvent;
                    if (!string.IsNullOrEmpty(dateVal))
                    {
                        newEvent.TargetDATE = FormatDate(dateVal, out var sortDate, out _);
                        newEvent.TargetSORTDATE = sortDate;
                    }
                    if (!string.IsNullOrEmpty(docPlace))
                        newEvent.PLACESUMMARY = docPlace;
                    if (!string.IsNullOrEmpty(placeDetail))
                        newEvent.PLACEDETAIL = placeDetail;
                }
                else
                {
                    newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, Data.ETypesOfStandardEvent.Burial));

                    // A new burial with no date after a death main event gets "After " plus the
                    // death's display date, e.g. "After 12 Mar 1901", which is then formatted like
                    // any other date.
                    if (string.IsNullOrEmpty(dateVal) && mainEvent?.TargetTypeCode == Data.ETypesOfStandardEvent.Death)
                    {
                        dateVal = $"After {mainEvent.TargetDATE}";
                    }

                    newEvent.TargetDATE = FormatDate(dateVal, out var sortDate, out _);
                    newEvent.TargetSORTDATE = sortDate;
                    newEvent.PLACESUMMARY = docPlace;
                    newEvent.PLACEDETAIL = placeDetail;
                }

                newEvent.DESCRIPTION = "";

                var subject = ApplyPersonToEvent(docSubj, newEvent);
                // New events always get the Deceased role; a reused main event keeps any role
                // already set.
                if (!UseMainEvent || string.IsNullOrEmpty(subject.Role1))
                {
                    subject.Role1 = "Deceased";
                    subject.ROLE1CODE = Data.ERoles.Deceased;
                }

                subject.REMARKS = GetRemarksDetail(docSubj);
                subject.Page = GetPageDetail(docSubj);
                subject.Line = GetLineDetail(docSubj);
                subject.Column = GetColumnDetail(docSubj);

                // Principal flag is set after placement fields and before cause, age and source
                // detail.
                subject.ISPRINCIPAL = true;
                var causeDeath = GetDetailStringValue(docSubj, ContentDir.CauseOfDeath, EINFOTYPES.CauseOfDeath);
                var conCauseDeath = GetDetailStringValue(docSubj, ContentDir.ContribCauseDeath, EINFOTYPES.ContribCauseDeath);
                if (!string.IsNullOrEmpty(conCauseDeath))
                    causeDeath = $"{causeDeath} (Contributing cause: {conCauseDeath})";
                // Cause of death is carried onto the burial entry in the same format as in
                // BuildDeathEvent.
                subject.CAUSE = causeDeath;

                subject.AGE = GetAge(docSubj);
                AddSourceDetail(docSubj, subject, templateClass);

                subject.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                return true;
            }

            return false;
        }

        private bool BuildWillEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent,
            bool UseMainEvent, out AssertedTargetModelVM newEvent)
        {
            // The out value is cleared first so every early return leaves newEvent null.
            newEvent = null;
            if (docSubj.Subject.SUBJECTTYPE != ETARGETTYPES.Person) //Person
                return false;

            // Only the principal subject of the document can be the testator.
            if (!docSubj.SUBJDOCLINK.ISPRINCIPALSUBJECT)
                return false;

            ETemplateGroupClass templateClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            // A will main event is updated only on reuse, never duplicated.
            if (mainEvent != null && mainEvent.TargetTypeCode == Data.ETypesOfStandardEvent.Will && !UseMainEvent)
                return false;

            //get vals from docSubj 
            string dateVal = GetDetailStringValue(docSubj, ContentDir.BurialDate, EINFOTYPES.BurialDate).Trim();

            //Doc Summary place to be used for place.
            string placeVal = _DocDataVM.PLACESUMMARY;

            // dateVal, read from the burial-date detail, is used only in this gate and is never
            // written to the event.
            if (!string.IsNullOrEmpty(dateVal) || !string.IsNullOrEmpty(placeVal) || UseMainEvent)
            {
                // Without reuse and a main event the method returns false with newEvent null, so
                // no will event is ever created here.
                if (UseMainEvent && mainEvent != null)
                {
                    newEvent = mainEvent;

                    // Only the place summary is updated, from the document's place summary; the
                    // date on the main event is not touched.
                    if (!string.IsNullOrEmpty(placeVal))
                        newEvent.PLACESUMMARY = placeVal;
                }
                else
                {
                    // Don't add events that aren't there.
                    return false;
                }

                newEvent.DESCRIPTION = "";

                var subject = ApplyPersonToEvent(docSubj, newEvent);
                // New events always get the Testator role; a reused main event keeps any role
                // already set.
                if (!UseMainEvent || string.IsNullOrEmpty(subject.Role1))
                {
                    subject.Role1 = "Testator";
                    subject.ROLE1CODE = Data.ERoles.Testator;
                }

                // Only remarks and page are filled; line, column, cause and age are not set for
                // wills.
                subject.REMARKS = GetRemarksDetail(docSubj);
                subject.Page = GetPageDetail(docSubj);
                subject.ISPRINCIPAL = true;
                AddSourceDetail(docSubj, subject, templateClass);

                subject.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                return true;
            }

            return false;
        }

        private bool BuildFuneralEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent,
            bool UseMainEvent, out AssertedTargetModelVM newEvent)
        {
            // The out value is cleared first so every early return leaves newEvent null.
            newEvent = null;
            if (docSubj.Subject.SUBJECTTYPE != ETARGETTYPES.Person) //Person
                return false;

            ETemplateGroupClass templateClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            // A funeral main event is updated only on reuse, never duplicated.
            if (mainEvent != null && mainEvent.TargetTypeCode == Data.ETypesOfStandardEvent.Funeral && !UseMainEvent)
                return false;

            //get vals from docSubj 
            string dateVal = GetDetailStringValue(docSubj, ContentDir.FuneralDate, EINFOTYPES.FuneralDate).Trim();
            // The funeral place name is not trimmed and is put in front of the place detail.
            string placeVal = GetDetailStringValue(docSubj, ContentDir.FuneralPlaceName, EINFOTYPES.FuneralPlaceName);

            string placeDetail = "";
            // Summary from general funeral place info; its change flag is discarded, and unlike
            // the burial builder there is no document-level place fallback.
            string docPlace = BuildDocSubjPlaceSummary(docSubj, EINFOTYPES.FuneralPlaceGeneral, mainEvent?.TargetTypeCode == Data.ETypesOfStandardEvent.Funeral, out placeDetail, out _);

            if (!string.IsNullOrEmpty(placeVal))
            {
                if (!string.IsNullOrEmpty(placeDetail))
                    placeDetail = $"{placeVal}, {placeDetail}";
                else
                    placeDetail = placeVal;
            }

            // Gated on the funeral place name; any subject, not only the principal, can get a
            // funeral event.
            if (!string.IsNullOrEmpty(dateVal) || !string.IsNullOrEmpty(placeVal) || UseMainEvent)
            {
                if (UseMainEvent && mainEvent != null)
                {
                    // Same object as mainEvent; HadChanges and PrimeSource are left unchanged.
                    newEvent = mainEvent;
                    if (!string.IsNullOrEmpty(dateVal))
                    {
                        newEvent.TargetDATE = FormatDate(dateVal, out var sortDate, out _);
                        newEvent.TargetSORTDATE = sortDate;
                    }
                    if (!string.IsNullOrEmpty(docPlace))
                        newEvent.PLACESUMMARY = docPlace;
                    if (!string.IsNullOrEmpty(placeDetail))
                        newEvent.PLACEDETAIL = placeDetail;
                }
                else
                {
                    newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, Data.ETypesOfStandardEvent.Funeral));

                    // With no date and a death main event, the funeral is dated "After" the
                    // death's display date, as for burials.
                    if (string.IsNullOrEmpty(dateVal) && mainEvent?.TargetTypeCode == Data.ETypesOfStandardEvent.Death)
                    {
                        dateVal = $"After {mainEvent.TargetDATE}";
                    }

                    newEvent.TargetDATE = FormatDate(dateVal, out var sortDate, out _);
                    newEvent.TargetSORTDATE = sortDate;
                    newEvent.PLACESUMMARY = docPlace;
                    newEvent.PLACEDETAIL = placeDetail;
                }

                newEvent.DESCRIPTION = "";

                var subject = ApplyPersonToEvent(docSubj, newEvent);
                // New events always get the Deceased role; a reused main event keeps any role
                // already set.
                if (!UseMainEvent || string.IsNullOrEmpty(subject.Role1))
                {
                    subject.Role1 = "Deceased";
                    subject.ROLE1CODE = Data.ERoles.Deceased;
                }

                subject.REMARKS = GetRemarksDetail(docSubj);
                subject.Page = GetPageDetail(docSubj);
                subject.Line = GetLineDetail(docSubj);
                subject.Column = GetColumnDetail(docSubj);

                // Every funeral subject is flagged principal, whatever its link to the document.
                subject.ISPRINCIPAL = true;
                var causeDeath = GetDetailStringValue(docSubj, ContentDir.CauseOfDeath, EINFOTYPES.CauseOfDeath);
                var conCauseDeath = GetDetailStringValue(docSubj, ContentDir.ContribCauseDeath, EINFOTYPES.ContribCauseDeath);
                // A contributing cause is appended in parentheses after the primary cause.
                if (!string.IsNullOrEmpty(conCauseDeath))
                    causeDeath = $"{causeDeath} (Contributing cause: {conCauseDeath})";
                subject.CAUSE = causeDeath;

                // The subject's age is recorded as for death and burial.
                subject.AGE = GetAge(docSubj);

                AddSourceDetail(docSubj, subject, templateClass);

                subject.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                return true;
            }

            // Reached when there is no date, no place name and no reuse request.
            return false;
        }
    }
}
