/*
 * Builds secondary events for a person named in a document: occupation or employment, physical
 * description, social security number, religion and residence, each alongside an optional main
 * event. Every Build method first rejects subjects that are not persons and main events of a
 * conflicting kind. It then gathers text from the subject's detail records and either creates an
 * event through BuildNewEvent or, for SSN, religion and residence when UseMainEvent is set, writes
 * into the main event itself. The event then goes through ApplyPersonToEvent, and the returned
 * event is stamped as principal with the subject's remarks, page, line, column, age and source
 * detail. The current template group, template, document data and SilentMode steer place
 * fallbacks, "Before" date prefixes and whether the user is asked through the dialog service.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Service that manages the extraction of event data from history docs
    /// </summary>
    public partial class EventService : IEventService
    {
        /// <summary>
        /// Ensure an OccupationEvent is built if data exists otherwise skip events
        /// </summary>
        private bool BuildOccupationEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent,
            out AssertedTargetModelVM newEvent)
        {
            // Clearing newEvent first means each early false return leaves the out value null; the
            // employment branch below is the one path that can return false with newEvent already
            // set.
            newEvent = null;
            //Ensure the subject is a person
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;

            // A main event that is itself a civil occupation already carries this information, so
            // no second occupation event is built beside it.
            if (mainEvent != null)
            {
                if (mainEvent.TargetTypeCode == TARGETTYPES.CIVILOCCUPATION)
                    return false;
            }

            // The template group class decides below whether the place summary starts from the
            // main event; only the military and insurance groups do so.
            ETemplateGroupClass grpClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;

            // A non-empty occupation detail selects the civil occupation branch; when it is empty
            // the method tries an employment event built from the work position record instead.
            string occupationDetail = GetOccupationDetail(docSubj);
            string residence, resStreet;
            GetResidencePlaceSummary(docSubj, mainEvent, out residence, out resStreet);

            if (!string.IsNullOrEmpty(occupationDetail))
            {
                newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, TARGETTYPES.CIVILOCCUPATION));

                bool isSort;
                ApplyEventDate(newEvent, docSubj, out isSort);

                // For military and insurance documents the main event's place comes first; with no
                // main event the summary starts empty, so the employment location below can fill
                // it.
                if (grpClass == ETemplateGroupClass.Military || grpClass == ETemplateGroupClass.Insurance)
                    newEvent.PLACESUMMARY = (mainEvent == null) ? string.Empty : GetEventPlace(mainEvent);

                string placeDetail, locEmployment, occRemarks;
                // placeDetail receives the employer name (or the place of employment if no
                // employer was read), locEmployment receives the other of the two, and occRemarks
                // receives the labelled work position, job and employment date lines.
                GetOccupationDetails(docSubj, out placeDetail, out locEmployment, out occRemarks);

                //use os and ls if ps is empty
                if (string.IsNullOrEmpty(newEvent.PLACESUMMARY))
                    newEvent.PLACESUMMARY = locEmployment;

                //ensure the place detail has only the place detail value combined
                newEvent.PLACEDETAIL = placeDetail;

                //decide whether fall back to use main event place
                if (!SilentMode)
                {
                    // Each fallback is offered only while the new field is still empty and the
                    // main event has a value, and the prompt defaults to No, so the field stays
                    // empty unless the user accepts; in SilentMode nothing is asked and no
                    // fallback is taken.
                    if (string.IsNullOrEmpty(newEvent.PLACESUMMARY) && mainEvent != null && !string.IsNullOrEmpty(mainEvent.PLACESUMMARY)
                        && _dialogService.ShowYesNoMessage("Use main event location as location for location of occupation?"
                        + Environment.NewLine + string.Format("'{0}'", mainEvent.PLACESUMMARY)
                        + Environment.NewLine + string.Format("({0}, {1})", docSubj.ACTUALNAME, occupationDetail),
                        "Assistance Required", MessageBoxButtonDefault.No))
                    {
                        newEvent.PLACESUMMARY = mainEvent.PLACESUMMARY;
                    }

                    // The place detail question is asked separately from the location question, so
                    // a user can accept the main event's location but decline its place detail, or
                    // the other way round.
                    if (string.IsNullOrEmpty(newEvent.PLACEDETAIL) && mainEvent != null && !string.IsNullOrEmpty(mainEvent.PLACEDETAIL)
                        && _dialogService.ShowYesNoMessage("Use main event place detail as place detail for location of occupation?"
                        + Environment.NewLine + string.Format("'{0}'", mainEvent.PLACEDETAIL)
                        + Environment.NewLine + string.Format("({0}, {1})", docSubj.ACTUALNAME, occupationDetail),
                        "Assistance Required", MessageBoxButtonDefault.No))
                    {
                        newEvent.PLACEDETAIL = mainEvent.PLACEDETAIL;
                    }
                }

                //report only "before DATE"
                if (!string.IsNullOrEmpty(newEvent.TargetDATE) && _CurrentTemplate.TEMPLATECODE == TEMPLATECODE.LISTHISTORY
                    && docSubj.SUBJDOCLINK.ISPRINCIPALSUBJECT)
                {
                    // Only for the list history template and the document's principal subject is
                    // the date turned into an upper bound: a date such as 1880 is passed to
                    // FormatDate as "Before 1880". The sort value and time from that call are not
                    // used here.
                    newEvent.TargetDATE = "Before " + newEvent.TargetDATE;
                    int sortValue;
                    string dateTime;
                    newEvent.TargetDATE = FormatDate(newEvent.TargetDATE, out sortValue, out dateTime);
                }

                //populate description and remarks with contents
                newEvent.DESCRIPTION = occupationDetail;
                // The occupation text becomes the description and the collected employment lines
                // become the remarks before the person is applied.
                newEvent.REMARKS = occRemarks;

                // The fields that follow are written to the event returned by ApplyPersonToEvent,
                // which is the object the rest of this method works with.
                AssertedTargetModelVM appliedEvent = ApplyPersonToEvent(docSubj, newEvent, false);

                // The applied event is marked principal with role code PRINCIPAL, and its remarks,
                // page, line, column and age come from the subject's own detail getters.
                appliedEvent.ISPRINCIPAL = true;
                appliedEvent.Role1 = "Principal";
                appliedEvent.ROLE1CODE = OCCUPATIONTYPECODE.PRINCIPAL;
                appliedEvent.REMARKS = GetRemarksDetail(docSubj);
                appliedEvent.Page = GetPageDetail(docSubj);
                appliedEvent.Line = GetLineDetail(docSubj);
                appliedEvent.Column = GetColumnDetail(docSubj);
                appliedEvent.ISPRINCIPAL = true;
                appliedEvent.AGE = GetAge(docSubj);

                // Source detail is added after every person field is set, using the same group
                // class that chose the place fallback above.
                AddSourceDetail(docSubj, appliedEvent, grpClass);

                //only provide extra comments from doc header
                appliedEvent.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                return true;
            }
            else
            {
                // In this branch the work position value, not the occupation, becomes the
                // description; it is the same info type code that GetOccupationDetails turns into
                // a "Work Position:" remark line.
                string employeeRecord = GetDetailStringValue(docSubj, ContentDir.WorkPosition, Constants.SUBJ_DOC_WORKPOSITION_INFOTYPECODE, null);

                //create a new employment event to hold the work position details
                newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, TARGETTYPES.EMPLOYMENT));

                bool isSort;
                ApplyEventDate(newEvent, docSubj, out isSort);

                //come up with the place summary
                if (grpClass == ETemplateGroupClass.Military || grpClass == ETemplateGroupClass.Insurance)
                    newEvent.PLACESUMMARY = (mainEvent == null) ? string.Empty : GetEventPlace(mainEvent);

                string placeDetail, locEmployment, occRemarks;
                GetOccupationDetails(docSubj, out placeDetail, out locEmployment, out occRemarks);

                //use locEmployment(used to be "os and ls") if ps is empty
                if (string.IsNullOrEmpty(newEvent.PLACESUMMARY))
                    newEvent.PLACESUMMARY = locEmployment;

                //ensure the place detail has only the place detail value combined
                newEvent.PLACEDETAIL = placeDetail;

                // An employment event is kept only if it has an employer or place detail, or a
                // work position; a date or location alone is not enough, and the method then falls
                // through to return false.
                if (!string.IsNullOrEmpty(newEvent.PLACEDETAIL)
                    || !string.IsNullOrEmpty(employeeRecord))
                {
                    //decide whether fall back to use main event place details
                    if (!SilentMode)
                    {
                        // The prompts mention employment, but the rules match the occupation
                        // branch: only empty fields are offered, only when the main event has a
                        // value, and the default is No.
                        if (string.IsNullOrEmpty(newEvent.PLACESUMMARY) && mainEvent != null && !string.IsNullOrEmpty(mainEvent.PLACESUMMARY)
                            && _dialogService.ShowYesNoMessage("Use main event location as location for location of employment?"
                            + Environment.NewLine + string.Format("'{0}'", mainEvent.PLACESUMMARY)
                            + Environment.NewLine + string.Format("({0}, {1})", docSubj.ACTUALNAME, occupationDetail),
                            "Assistance Required", MessageBoxButtonDefault.No))
                        {
                            newEvent.PLACESUMMARY = mainEvent.PLACESUMMARY;
                        }

                        if (string.IsNullOrEmpty(newEvent.PLACEDETAIL) && mainEvent != null && !string.IsNullOrEmpty(mainEvent.PLACEDETAIL)
                            && _dialogService.ShowYesNoMessage("Use main event place detail as place detail for location of employment?"
                            + Environment.NewLine + string.Format("'{0}'", mainEvent.PLACEDETAIL)
                            + Environment.NewLine + string.Format("({0}, {1})", docSubj.ACTUALNAME, occupationDetail),
                            "Assistance Required", MessageBoxButtonDefault.No))
                        {
                            newEvent.PLACEDETAIL = mainEvent.PLACEDETAIL;
                        }
                    }

                    //report only "before DATE"
                    if (!string.IsNullOrEmpty(newEvent.TargetDATE) && _CurrentTemplate.TEMPLATECODE == TEMPLATECODE.LISTHISTORY
                        && docSubj.SUBJDOCLINK.ISPRINCIPALSUBJECT)
                    {
                        // This is the same "Before" prefix rule as in the occupation branch,
                        // applied only to list history documents for the principal subject.
                        newEvent.TargetDATE = "Before " + newEvent.TargetDATE;
                        int sortValue;
                        string dateTime;
                        newEvent.TargetDATE = FormatDate(newEvent.TargetDATE, out sortValue, out dateTime);
                    }

                    //populate description and remarks with contents
                    newEvent.DESCRIPTION = employeeRecord;
                    // Without a work position the description falls back to the literal
                    // "Employee". For example, an employer record alone yields the description
                    // "Employee" with the employer name as place detail.
                    if (string.IsNullOrEmpty(newEvent.DESCRIPTION))
                        newEvent.DESCRIPTION = @"Employee";
                    newEvent.REMARKS = occRemarks;

                    AssertedTargetModelVM appliedEvent = ApplyPersonToEvent(docSubj, newEvent, false);

                    appliedEvent.ISPRINCIPAL = true;
                    appliedEvent.Role1 = @"Principal";
                    appliedEvent.ROLE1CODE = OCCUPATIONTYPECODE.PRINCIPAL;
                    appliedEvent.REMARKS = GetRemarksDetail(docSubj);
                    appliedEvent.Page = GetPageDetail(docSubj);
                    appliedEvent.Line = GetLineDetail(docSubj);
                    appliedEvent.Column = GetColumnDetail(docSubj);
                    appliedEvent.ISPRINCIPAL = true;
                    appliedEvent.AGE = GetAge(docSubj);

                    AddSourceDetail(docSubj, appliedEvent, grpClass);

                    //only provide extra comments from doc header
                    appliedEvent.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                    return true;
                }
            }
            // This return is reached when the employment branch has neither place detail nor work
            // position; newEvent still holds the unfinished employment event here, so callers must
            // go by the return value.
            return false;
        }

        /// <summary>
        /// Build a single physical description event
        /// </summary>
        private bool BuildPhysicalDescEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent,
            out AssertedTargetModelVM newEvent)
        {
            // newEvent stays null on every false return of this method and is set only once a
            // description has been assembled.
            newEvent = null;
            //Ensure the subject is a person
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;

            if (mainEvent != null)
            {
                // No second physical description is built when the main event already is one.
                if (mainEvent.TargetTypeCode == TARGETTYPES.PHYSDESCRIPTION)
                    return false;
            }

            // In this builder the group class is passed only to AddSourceDetail; the place always
            // comes from the main event, whatever the group.
            ETemplateGroupClass grpClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;

            //Build the complete descriptive phrase from smaller details
            //apparel, height, weight, complexion, eyes, hair, marks
            string apparel = GetDetailStringValue(docSubj, ContentDir.PhysDescGeneral, PHYSDESCTYPECODE.APPAREL).Trim();
            // Each value is trimmed so that whitespace-only entries count as empty in the checks
            // below.
            string height = GetDetailStringValue(docSubj, ContentDir.PhysDescHeight, PHYSDESCTYPECODE.HEIGHT).Trim();
            string weight = GetDetailStringValue(docSubj, ContentDir.PhysDescWeight, PHYSDESCTYPECODE.WEIGHT).Trim();
            string heightFt = GetDetailStringValue(docSubj, ContentDir.PhysDescHgtFt, PHYSDESCTYPECODE.HEIGHTFT).Trim();
            string heightInch = GetDetailStringValue(docSubj, ContentDir.PhysDescHgtIn, PHYSDESCTYPECODE.HEIGHTINCH).Trim();
            string complex = GetDetailStringValue(docSubj, ContentDir.PhysDescComplex, PHYSDESCTYPECODE.COMPLEXION).Trim();
            string eyes = GetDetailStringValue(docSubj, ContentDir.PhysDescEye, PHYSDESCTYPECODE.EYES).Trim();
            string hair = GetDetailStringValue(docSubj, ContentDir.PhysDescHair, PHYSDESCTYPECODE.HAIR).Trim();
            string marks = GetDetailStringValue(docSubj, ContentDir.PhysDescMarks, PHYSDESCTYPECODE.MARKS).Trim();

            // Segments are appended in a fixed order, and each present value adds a labelled
            // segment ending in a semicolon and two spaces. Apparel instead ends with a comma, and
            // marks end with spaces only.
            StringBuilder sb = new StringBuilder();

            //description
            if (!string.IsNullOrEmpty(apparel))
            {
                sb.Append(string.Format("{0}, ", apparel));
            }

            //height
            if (!string.IsNullOrEmpty(height))
            {
                // A combined height value wins; the separate feet and inch values are used only
                // when it is empty.
                sb.Append(string.Format("Height: {0};  ", height));
            }
            else if (!string.IsNullOrEmpty(heightFt) || !string.IsNullOrEmpty(heightInch))
            {
                // For example, feet "5" and inches "10" give "Height: 5 ft 10 in.;  ", while
                // inches alone give "Height:  10 in.;  " with the double space kept.
                sb.Append("Height: ");
                if (!string.IsNullOrEmpty(heightFt))
                    sb.Append(string.Format("{0} ft", heightFt));
                if (!string.IsNullOrEmpty(heightInch))
                    sb.Append(string.Format(" {0} in.", heightInch));
                sb.Append(";  ");
            }

            //weight
            if (!string.IsNullOrEmpty(weight))
            {
                sb.Append(string.Format("Weight: {0};  ", weight));
            }

            //complexion
            if (!string.IsNullOrEmpty(complex))
            {
                sb.Append(string.Format("Complexion: {0};  ", complex));
            }

            //eyes
            if (!string.IsNullOrEmpty(eyes))
            {
                sb.Append(string.Format("Eye color: {0};  ", eyes));
            }

            //hair
            if (!string.IsNullOrEmpty(hair))
            {
                sb.Append(string.Format("Hair color: {0};  ", hair));
            }

            //marks
            if (!string.IsNullOrEmpty(marks))
            {
                sb.Append(string.Format("Marks: {0}  ", marks));
            }

            // Trimming removes the trailing spaces, and then one final semicolon is cut, so
            // "Weight: 150;  Eye color: Blue;  " becomes "Weight: 150;  Eye color: Blue". When
            // every part is empty, desc is empty and no event is made.
            string desc = sb.ToString().Trim();
            if (desc.EndsWith(";"))
                desc = desc.Substring(0, desc.Length - 1);

            if (!string.IsNullOrEmpty(desc))
            {
                newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, TARGETTYPES.PHYSDESCRIPTION));

                //date and sorting value come from the main event
                if (mainEvent != null)
                {
                    // With a main event, its date is reformatted and its sort value copied, so the
                    // description is dated like the main event; without one, ApplyEventDate is not
                    // called and the date stays as BuildNewEvent left it.
                    int sortValue;
                    string timeValue;
                    newEvent.TargetDATE = FormatDate(mainEvent.TargetDATE, out sortValue, out timeValue);
                    newEvent.TargetSORTDATE = sortValue;
                }

                // The place summary is copied verbatim from the main event, not through
                // GetEventPlace, and the place detail is always empty for this event type.
                newEvent.PLACESUMMARY = (mainEvent == null) ? string.Empty : mainEvent.PLACESUMMARY;
                newEvent.PLACEDETAIL = "";

                newEvent.DESCRIPTION = desc;

                AssertedTargetModelVM appliedEvent = ApplyPersonToEvent(docSubj, newEvent, false);

                appliedEvent.ISPRINCIPAL = true;
                appliedEvent.Role1 = "Principal";
                appliedEvent.ROLE1CODE = OCCUPATIONTYPECODE.PRINCIPAL;
                appliedEvent.REMARKS = GetRemarksDetail(docSubj);
                appliedEvent.Page = GetPageDetail(docSubj);
                appliedEvent.Line = GetLineDetail(docSubj);
                appliedEvent.Column = GetColumnDetail(docSubj);
                appliedEvent.ISPRINCIPAL = true;
                appliedEvent.AGE = GetAge(docSubj);

                AddSourceDetail(docSubj, appliedEvent, grpClass);

                //only provide extra comments from doc header
                appliedEvent.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                return true;
            }
            return false;
        }


        /// <summary>
        /// Build a single SS DI number event
        /// </summary>
        private bool BuildSSDIEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent,
            bool UseMainEvent, out AssertedTargetModelVM newEvent)
        {
            // newEvent stays null on every false return; a true return can hand back the caller's
            // own main event when UseMainEvent is set.
            newEvent = null;
            //Ensure the subject is a person
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;

            if (mainEvent != null)
            {
                // A main event that already is a social security card blocks a separate event,
                // unless the caller asks for the data to be written into that main event.
                if (mainEvent.TargetTypeCode == TARGETTYPES.SSSCARD && !UseMainEvent)
                    return false;
            }

            ETemplateGroupClass grpClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;

            // No event is built without an SSN value. The value is not trimmed, so whitespace
            // alone still counts as present.
            string ssn = GetDetailStringValue(docSubj, ContentDir.SSN, SSDETAILSINFOTYPES.SSN);

            string residence, resStreet;
            GetResidencePlaceSummary(docSubj, mainEvent, out residence, out resStreet);

            if (!string.IsNullOrEmpty(ssn))
            {
                newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, TARGETTYPES.SSSCARD));

                // When UseMainEvent is set and a main event exists, that object is changed in
                // place: its place summary is replaced by GetEventPlace of itself, its place
                // detail is cleared and its description becomes the SSN.
                if (UseMainEvent && mainEvent != null)
                {
                    newEvent = mainEvent;
                    newEvent.PLACESUMMARY = (mainEvent == null) ? string.Empty : GetEventPlace(mainEvent);
                }
                else
                {
                    // Otherwise a fresh SS card event is dated from the subject through
                    // ApplyEventDate, and its place summary is left as built.
                    newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, TARGETTYPES.SSSCARD));
                    bool isSort;
                    ApplyEventDate(newEvent, docSubj, out isSort);
                }

                newEvent.PLACEDETAIL = "";

                //populate description and remarks with contents
                newEvent.DESCRIPTION = ssn;

                AssertedTargetModelVM appliedEvent = ApplyPersonToEvent(docSubj, newEvent, false);

                appliedEvent.ISPRINCIPAL = true;
                appliedEvent.Role1 = "Principal";
                appliedEvent.ROLE1CODE = OCCUPATIONTYPECODE.PRINCIPAL;
                appliedEvent.REMARKS = GetRemarksDetail(docSubj);
                appliedEvent.Page = GetPageDetail(docSubj);
                appliedEvent.Line = GetLineDetail(docSubj);
                appliedEvent.Column = GetColumnDetail(docSubj);
                appliedEvent.ISPRINCIPAL = true;
                appliedEvent.AGE = GetAge(docSubj);

                AddSourceDetail(docSubj, appliedEvent, grpClass);

                //only provide extra comments from doc header
                appliedEvent.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                return true;
            }
            return false;
        }


        /// <summary>
        /// Get occupation detail from DOC
        /// </summary>
        private void GetOccupationDetails(DocumentSubjectModelVM docSubj, out string placeDetail, out string locEmployment, out string occRemarks)
        {
            // All three outputs start empty, so a subject without employment records yields three
            // empty strings.
            placeDetail = string.Empty;
            occRemarks = string.Empty;
            locEmployment = string.Empty;
            System.Text.StringBuilder remarks = new System.Text.StringBuilder();
            // Records are read in their stored order, and that order decides which value ends in
            // placeDetail and which in locEmployment when several employer or place records exist.
            foreach (DOCUMENTDETAILSCONTENTVM infoRec in docSubj.DetailContentRecs)
            {
                switch (infoRec.INFOTYPECODE)
                {
                    ////cdir::cos_name           "OS Residence"
                    case Constants.SUBJ_DOC_EMPLOYERNAME_INFOTYPECODE:
                        // An employer name always takes placeDetail, and anything already there
                        // moves to locEmployment. For example, place "Lowell" then employer "Mill
                        // Co" give placeDetail "Mill Co" and locEmployment "Lowell"; employers "A"
                        // then "B" give placeDetail "B" and locEmployment "A".
                        if (!string.IsNullOrEmpty(placeDetail))
                            locEmployment = placeDetail;
                        placeDetail = infoRec.VALUE.ToString();
                        break;

                    ////cdir::cls_name           "LS Residence"
                    case Constants.SUBJ_DOC_PLACEEMPLOYMENT_INFOTYPECODE:
                        // A place of employment fills placeDetail only while it is empty and
                        // otherwise replaces locEmployment. For example, employer "Mill Co" then
                        // place "Lowell" give the same result as the reverse order: placeDetail
                        // "Mill Co" and locEmployment "Lowell".
                        if (!string.IsNullOrEmpty(placeDetail))
                            locEmployment = infoRec.VALUE.ToString();
                        else
                            placeDetail = infoRec.VALUE.ToString();
                        break;

                    ////cdir::cOccupation        "Occupation"
                    case Constants.SUBJ_DOC_WORKPOSITION_INFOTYPECODE:
                        // The remaining codes only add labelled lines to the remarks and skip
                        // empty values; AppendLine ends every line, the last one included, with a
                        // newline.
                        if (!string.IsNullOrEmpty(infoRec.VALUE.ToString()))
                            remarks.AppendLine(@"Work Position: " + infoRec.VALUE.ToString());
                        break;

                    ////cdir::cJob               "Job"
                    case Constants.SUBJ_DOC_JOBDESC_INFOTYPECODE:
                        if (!string.IsNullOrEmpty(infoRec.VALUE.ToString()))
                            remarks.AppendLine(@"Job Description: " + infoRec.VALUE.ToString());
                        break;

                    ////cdir::cEmployDt          "Employ Dt"
                    case Constants.SUBJ_DOC_STARTDATE_EMPLOYMENT_INFOTYPECODE:
                        if (!string.IsNullOrEmpty(infoRec.VALUE.ToString()))
                            remarks.AppendLine(@"Starting date of employment: " + infoRec.VALUE.ToString());
                        break;

                    case Constants.SUBJ_DOC_ENDDATE_EMPLOYMENT_INFOTYPECODE:
                        if (!string.IsNullOrEmpty(infoRec.VALUE.ToString()))
                            remarks.AppendLine(@"Ending date of employment: " + infoRec.VALUE.ToString());
                        break;

                }
            }

            // For example, a work position "Clerk" and a job "Filing" give the two lines "Work
            // Position: Clerk" and "Job Description: Filing".
            occRemarks = remarks.ToString();
        }

        /// <summary>
        /// Build a single religion event
        /// </summary>
        private bool BuildReligionEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent,
            bool UseMainEvent, out AssertedTargetModelVM newEvent)
        {
            // newEvent stays null on every false return; with UseMainEvent it can be the caller's
            // own main event.
            newEvent = null;
            //Ensure the subject is a person
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;

            ETemplateGroupClass grpClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;

            // Unless the data is to be written into the main event, no religion event is built
            // beside a religion, marriage, baptism, confirmation, bar mitzvah or bat mitzvah main
            // event.
            if (mainEvent != null && !UseMainEvent)
            {
                switch (mainEvent.TargetTypeCode)
                {
                    //do not duplicate religion in an event on these
                    case TARGETTYPES.RELIGION:
                    case Constants.MARRIAGE_EVENTTYPE:
                    case Constants.BAPTISM_EVENTTYPE:
                    case Constants.CONFIRMATION_EVENTTYPE:
                    case Constants.BAR_MITZVAH_EVENTTYPE:
                    case Constants.BAT_MITZVAH_EVENTTYPE:
                        return false;
                }
            }

            // The subject's own religion wins and reads, for example, "Catholic religion". Only
            // when it is empty is the common church name value tried, giving for example
            // "associated with St. Mary".
            string religion = GetDetailStringValue(docSubj, ContentDir.Religion, RELIGIONINFOTYPES.RELIGION).Trim();
            if (!string.IsNullOrEmpty(religion))
                religion = string.Format(@"{0} religion", religion);
            if (string.IsNullOrEmpty(religion))
            {
                religion = GetCommonStringForInfoType(RELIGIONINFOTYPES.CHURCHNAME).Trim();
                if (!string.IsNullOrEmpty(religion))
                    religion = string.Format(@"associated with {0}", religion);
            }

            // The church is looked up the same way, subject detail first and then
            // GetCommonStringValue; only the fallback value is trimmed.
            string church = GetDetailStringValue(docSubj, ContentDir.ChurchName, RELIGIONINFOTYPES.CHURCHNAME);
            if (string.IsNullOrEmpty(church))
                church = GetCommonStringValue(ContentDir.cChurchName, RELIGIONINFOTYPES.CHURCHNAME).Trim();

            //if the church and religion are the same thing, we must only use one
            if (!string.IsNullOrEmpty(church))
            {
                // If the religion text already contains the church name, the religion is dropped
                // so the church is not written twice. For example, no subject religion and a
                // common church "St. Mary" give religion "associated with St. Mary" and church
                // "St. Mary", so religion becomes empty. The check is case-sensitive.
                if(religion.Contains(church))
                    religion = string.Empty;
            }

            // With UseMainEvent the method continues even when both texts are empty; if mainEvent
            // is also null, a new religion event is created with an empty description and true is
            // returned.
            if ((!string.IsNullOrEmpty(religion) || !string.IsNullOrEmpty(church)) || UseMainEvent)
            {
                if (UseMainEvent && mainEvent != null)
                {
                    // The main event object itself is changed; PrimeSource becomes true only when
                    // the current document's template is the religion template.
                    newEvent = mainEvent;
                    newEvent.PrimeSource = (_DocDataVM.TEMPLATECODE == TEMPLATECODE.RELIGION);
                }
                else
                {
                    // A separate religion event is dated from the subject, placed at the main
                    // event's place if there is one, and flagged as not being a main event.
                    newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, TARGETTYPES.RELIGION));

                    bool isSort = false;
                    ApplyEventDate(newEvent, docSubj, out isSort);
                    newEvent.PLACESUMMARY = (mainEvent == null) ? string.Empty : GetEventPlace(mainEvent);

                    newEvent.TargetTitle = "Religion";
                    newEvent.TargetTypeName = "Religion";
                    newEvent.IsMainEvent = false;
                }

                // Place detail is written only when a church exists, so a reused main event
                // otherwise keeps its own place detail; DESCRIPTION is always overwritten, even
                // with an empty string.
                if (!string.IsNullOrEmpty(church))
                    newEvent.PLACEDETAIL = church;
                
                newEvent.DESCRIPTION = religion;

                AssertedTargetModelVM appliedEvent = ApplyPersonToEvent(docSubj, newEvent, false);

                appliedEvent.ISPRINCIPAL = true;
                // A reused main event keeps the role it already has, such as groom or bride; new
                // events and main events without a role get "Principal".
                if (!UseMainEvent || string.IsNullOrEmpty(appliedEvent.Role1))
                {
                    appliedEvent.Role1 = "Principal";
                    appliedEvent.ROLE1CODE = OCCUPATIONTYPECODE.PRINCIPAL;
                }
                // An unknown sex ("?" or "U") is inferred from a groom or bride role, and the
                // inferred value is also stored on the subject record.
                if (appliedEvent.Sex == "?" || appliedEvent.Sex.Equals("U"))
                {
                    if (appliedEvent.ROLE1CODE == Constants.ROLECODE_GROOM)
                    {
                        appliedEvent.Sex = "M";
                        docSubj.Subject.SEX = "M";
                    }
                    else if(appliedEvent.ROLE1CODE == Constants.ROLECODE_BRIDE)
                    {
                        appliedEvent.Sex = "F";
                        docSubj.Subject.SEX = "F";
                    }
                }
                
                
                appliedEvent.REMARKS = GetRemarksDetail(docSubj);
                appliedEvent.Page = GetPageDetail(docSubj);
                appliedEvent.Line = GetLineDetail(docSubj);
                appliedEvent.Column = GetColumnDetail(docSubj);
                appliedEvent.ISPRINCIPAL = true;
                appliedEvent.AGE = GetAge(docSubj);

                AddSourceDetail(docSubj, appliedEvent, grpClass);

                //only provide extra comments from doc header
                appliedEvent.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                return true;
            }
            return false;
        }

        /// <summary>
        /// Get residence summary information for the subject
        /// </summary>
        private bool GetResidencePlaceSummary(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent,
            out string residence, out string resStreet)
        {
            // True is returned only when a non-empty residence results; resStreet carries any
            // street detail, which the residence builder uses as place detail.
            string streetName = "";
            string houseNum = "";

            bool showResidence = false;
            if (mainEvent != null)
            {
                // House number and street are read only for main events of which a residence is
                // part: census, voter registration, residence, taxes and land.
                if (mainEvent.TargetTypeCode == Constants.CENSUS_EVENTTYPE
                    || mainEvent.TargetTypeCode == Constants.VOTER_REG_EVENTTYPE
                    || mainEvent.TargetTypeCode == TARGETTYPES.RESIDENCE
                    || mainEvent.TargetTypeCode == Constants.TAXES_EVENTTYPE
                    || mainEvent.TargetTypeCode == Constants.LAND_EVENTTYPE)
                {
                    showResidence = true;
                }
            }

            if (showResidence)
            {
                streetName = GetDetailStringValue(docSubj, this.ContentDir.Street, PLACESINFOTYPES.STREET).Trim();
                houseNum = GetDetailStringValue(docSubj, this.ContentDir.HouseNum, PLACESINFOTYPES.HOUSENUM).Trim();
                // For example, house "12" and street "Elm St" give "12 Elm St"; a missing house
                // number leaves " Elm St", which the trim turns into "Elm St".
                streetName = string.Format("{0} {1}", houseNum, streetName);
                streetName = streetName.Trim();
            }

            //use any residence place type
            bool usedMainEvents;
            residence = this.BuildDocSubjPlaceSummary(docSubj, PLACETYPE.RESIDENCE, false, out resStreet, out usedMainEvents).Trim();

            //try fall back to old data
            if (string.IsNullOrEmpty(streetName))
            {
                // When no house number or street was read, an older residence street field is
                // tried, and it also stands in for the residence when the place summary came back
                // empty.
                streetName = this.GetDetailStringForInfoType(docSubj, WILLPLACEINFOTYPES.RESSTREET).Trim();
                if (string.IsNullOrEmpty(residence))
                    residence = streetName;
            }

            // The street parts are merged: with no street from the place summary, the street read
            // here is used alone; with both, it goes first, so "12 Elm St" and "Ward 3" give "12
            // Elm St, Ward 3".
            if (string.IsNullOrEmpty(resStreet))
            {
                resStreet = streetName;
            }
            else if (!string.IsNullOrEmpty(streetName))
            {
                resStreet = string.Format("{0}, {1}", streetName, resStreet).Trim();
            }

            // As a last resort, and only for residence-type main events, the main event's own
            // place is used as the residence.
            if (string.IsNullOrEmpty(residence) && showResidence)
            {
                residence = (mainEvent == null) ? string.Empty : GetEventPlace(mainEvent);
            }

            if(!string.IsNullOrEmpty(residence))
                return true;

            return false;
        }

        /// <summary>
        /// Build a single residence event
        /// </summary>
        private bool BuildResidenceEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent, 
            bool UseMainEvent, out AssertedTargetModelVM newEvent)
        {
            // newEvent stays null on every false return of this method.
            newEvent = null;
            //Ensure the subject is a person
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;

            ETemplateGroupClass grpClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;

            if (mainEvent != null)
            {
                // A residence main event blocks a separate residence event unless its data is to
                // be written into it, and no residence is built at all without a main event.
                if (mainEvent.TargetTypeCode == TARGETTYPES.RESIDENCE && !UseMainEvent)
                    return false;
            }

            if (mainEvent == null) //a residence is not stored without an anchor event
                return false;

            //use any residence place type
            string residence, resStreet;
            if (GetResidencePlaceSummary(docSubj, mainEvent, out residence, out resStreet))
            {
                //No need to re-create same residence value twice, place using PLACESUMMARY, else place using PLACEDETAIL
                //uninformative residence without street detail
                if(string.IsNullOrEmpty(resStreet) && !UseMainEvent)
                    return false;

                // A street text equal to the residence, ignoring case, is cleared so the same text
                // is not stored as both summary and detail; residence and street both "Elm St"
                // leave only the summary.
                if (string.Compare(resStreet, residence, true) == 0)
                    resStreet = string.Empty;

                // The main event is changed in place, but only with non-empty values, so its
                // existing place summary or detail survives when nothing new was found.
                if (UseMainEvent && mainEvent != null)
                {
                    newEvent = mainEvent;
                    if (!string.IsNullOrEmpty(residence))
                        newEvent.PLACESUMMARY = residence;
                    if (!string.IsNullOrEmpty(resStreet))
                        newEvent.PLACEDETAIL = resStreet;
                }
                else
                {
                    // A new residence event is dated from the subject and takes both place values
                    // as they stand, including an empty street.
                    newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, TARGETTYPES.RESIDENCE));

                    bool isSort;
                    ApplyEventDate(newEvent, docSubj, out isSort);
                    newEvent.PLACESUMMARY = residence;
                    newEvent.PLACEDETAIL = resStreet;
                }

                // The description is cleared in both cases, a reused main event included.
                newEvent.DESCRIPTION = "";

                AssertedTargetModelVM appliedEvent = ApplyPersonToEvent(docSubj, newEvent, false);

                appliedEvent.ISPRINCIPAL = true;
                // New events and main events without a role get the role "Resident" with the
                // PRINCIPAL role code; a reused main event keeps its role.
                if (!UseMainEvent || string.IsNullOrEmpty(appliedEvent.Role1))
                {
                    appliedEvent.Role1 = "Resident";
                    appliedEvent.ROLE1CODE = OCCUPATIONTYPECODE.PRINCIPAL;
                }
                appliedEvent.REMARKS = GetRemarksDetail(docSubj);
                appliedEvent.Page = GetPageDetail(docSubj);
                appliedEvent.Line = GetLineDetail(docSubj);
                appliedEvent.Column = GetColumnDetail(docSubj);
                appliedEvent.ISPRINCIPAL = true;
                appliedEvent.AGE = GetAge(docSubj);

                AddSourceDetail(docSubj, appliedEvent, grpClass);

                //only provide extra comments from doc header
                appliedEvent.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                return true;
            }
            return false;
        }
    }
}
