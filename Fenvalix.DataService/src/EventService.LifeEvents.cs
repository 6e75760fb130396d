/*
 * Builds genealogical events for one person on a transcribed document: death at sea, death
 * inferred from a burial, education, generic, land, tax, naturalization, immigration, travel,
 * emigration and military service. Every builder first rejects subjects that are not persons. It
 * then reads the subject's template details and the document-wide common values, and either fills
 * the caller's main event in place or creates a second event through BuildNewEvent. On success it
 * links the person with ApplyPersonToEvent and fills the role, remarks, page, line, column, age
 * and source detail on that link. All builders share _CurrentTemplateGroup, for the group class
 * passed to AddSourceDetail, and _DocDataVM, for the document id, place summary and description. A
 * true return means an event was produced or updated, and the out event is null on every false
 * return.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm.Native;
using DevExpress.XtraReports.UI;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.DataService
{
    public partial class EventService : IEventService
    {
        /// <summary>
        /// Adds a separate Travel event that records a death at sea. This happens only when the
        /// subject's died-on-voyage detail is "1" and the main event is not already a Travel event.
        /// The date comes from GetTravelDate on the main event and the place detail from the
        /// document's ship name. It returns false when neither a date nor a ship name is found.
        /// </summary>
        private bool BuildDeathOnVoyageEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent, out AssertedTargetModelVM newEvent)
        {
            // Out parameters must be assigned before any return, so every early exit below hands
            // the caller a null event.
            newEvent = null;
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;
            // The group class is read once here and used only when the person's source detail is
            // added at the end.
            ETemplateGroupClass groupClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            bool HadChanges;
            string TravelDate, PlaceDetail, TravelMethod, Departure, Arrival; //Travel event info taken from title data on the Death Template

            // A main event that is itself a Travel event is skipped, so this builder only adds a
            // voyage event beside some other kind of main event.
            if (mainEvent != null && mainEvent.TargetTypeCode.GetValueOrDefault() == EEventType.Travel)
                return false;
            // The flag must equal the string "1". Any other value, including empty, means the
            // subject did not die on the voyage.
            if (GetDetailValue(docSubj, ContentDir.DiedOnVoyageYN, ETemplateDetailType.DiedOnVoyage, null) != "1")
                return false;

            // The new event inherits the main event's changed state, and is false when there is no
            // main event.
            HadChanges = mainEvent != null && mainEvent.HadChanges;
            TravelDate = GetTravelDate(mainEvent);
            PlaceDetail = GetCommonStringValue(ContentDir.cShipName, ETemplateCommonInfoType.SHIPNAME);

            TravelMethod = "Died at sea";
            Departure = GetCommonStringValue(ContentDir.cDeparturePort, ETemplateCommonInfoType.DEPARTURE_PT);
            Arrival = GetCommonStringValue(ContentDir.cArrivalPort, ETemplateCommonInfoType.ARRIVAL_PT);
            // Prefixes are added only to non-empty ports, so the description reads, for example,
            // "Left from: Hamburg, Destined for: New York".
            if (!String.IsNullOrEmpty(Departure))
                Departure = "Left from: " + Departure;
            if (!String.IsNullOrEmpty(Arrival))
                Arrival = "Destined for: " + Arrival;

            // Either a date or a ship name is enough to create the event. With neither, nothing is
            // built and the method returns false.
            if (!String.IsNullOrEmpty(TravelDate) || !String.IsNullOrEmpty(PlaceDetail)) //new travel event
            {
                newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, EEventType.Travel));

                int TargetSORTDATE;
                string TargetDATE;
                // FormatDate gives the display date and, through out, the integer sort date. The
                // sort string is not used.
                TargetDATE = FormatDate(TravelDate, out TargetSORTDATE, out string TargetSORTSTRING);
                newEvent.TargetDATE = TargetDATE;
                newEvent.TargetSORTDATE = TargetSORTDATE;
                newEvent.PLACESUMMARY = TravelMethod;
                newEvent.PLACEDETAIL = PlaceDetail;
                // When both ports are empty, the format gives ", " and Trim leaves ",", which the
                // next check turns into an empty description.
                newEvent.DESCRIPTION = String.Format("{0}, {1}", Departure, Arrival).Trim();
                if (newEvent.DESCRIPTION == ",")
                    newEvent.DESCRIPTION = "";
                newEvent.HadChanges = HadChanges;
                // ApplyPersonToEvent returns the person's link to the event, and the role, cause,
                // age and source fields below are set on that link, not on the event.
                AssertedTargetModelVM EventPerson = ApplyPersonToEvent(docSubj, newEvent, false);
                EventPerson.ISPRINCIPAL = true;
                // A role that is already set is kept. Only an empty role is defaulted to Deceased.
                if (string.IsNullOrEmpty(EventPerson.Role1))
                {
                    EventPerson.Role1 = "Deceased";
                    EventPerson.ROLE1CODE = EEventRole.Deceased;
                }
                EventPerson.REMARKS = GetRemarksDetail(docSubj);
                EventPerson.Page = GetPageDetail(docSubj);
                EventPerson.Line = GetLineDetail(docSubj);
                EventPerson.Column = GetColumnDetail(docSubj);
                // The primary cause is read under the Primary_Cause selector and the contributing
                // cause under Contributing_Cause, both from the subject's details.
                string cause = GetDetailStringValue(docSubj, ContentDir.CauseOfDeath, ECauseOfDeath.Primary_Cause, null);
                string causeContrib = GetDetailStringValue(docSubj, ContentDir.ContribCauseDeath, ECauseOfDeath.Contributing_Cause, null);
                // For example, a primary cause "Fever" with a contributing cause "Dysentery"
                // becomes "Fever (Contributing cause: Dysentery)".
                if (!string.IsNullOrEmpty(causeContrib))
                {
                    cause = $"{cause} (Contributing cause: {causeContrib})";
                }
                EventPerson.CAUSE = cause;
                EventPerson.AGE = GetAge(docSubj);
                AddSourceDetail(docSubj, EventPerson, groupClass);
                // The person's source comments take the whole document's description.
                EventPerson.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Creates a Death event dated "Before" the main event's date. It applies only when the
        /// main event has the DiedDate type code and the subject has no death date of its own. It
        /// returns false when there is no main event, when the type differs, when a death date
        /// detail exists, or when the main event has no date.
        /// </summary>
        private bool BuildDeathByBurialEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent, out AssertedTargetModelVM newEvent)
        {
            newEvent = null;
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;
            ETemplateGroupClass groupClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            if (mainEvent == null)
                return false;
            if (mainEvent.TargetTypeCode != EEventType.DiedDate)
                return false;

            bool HadChanges;
            string DeathDate, PlaceDetail, TravelMethod;

            // The changed flag is taken from the DeathDate detail itself, before its value is
            // read.
            HadChanges = DetailValueChanged(docSubj, ContentDir.DeathDate);
            DeathDate = GetDetailStringValue(docSubj, ContentDir.DeathDate, ETemplateDetailType.DeathDate, null);
           
            // A subject with its own recorded death date gets no inferred event here.
            if (!string.IsNullOrEmpty(DeathDate))
                return false;

            if (mainEvent.TargetTypeCode != EEventType.DiedDate)
                return false;
            // For example, a main event dated "14 Jun 1888" gives "Before 14 Jun 1888", which
            // FormatDate then turns into a display date and a sort date.
            if (!string.IsNullOrEmpty(mainEvent.TargetDATE))
                DeathDate = "Before " + mainEvent.TargetDATE;

            // Place and method are always empty here, so whether an event is built depends only on
            // whether the main event had a date.
            PlaceDetail = "";
            TravelMethod = "";

            if (!String.IsNullOrEmpty(DeathDate) || !String.IsNullOrEmpty(TravelMethod)) //new death event
            {
                // The type comes from Data.ETypesOfStandardEvent.Death rather than from
                // EEventType.
                newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, Data.ETypesOfStandardEvent.Death));

                int TargetSORTDATE;
                string TargetDATE;
                TargetDATE = FormatDate(DeathDate, out TargetSORTDATE, out string TargetSORTSTRING);
                newEvent.TargetDATE = TargetDATE;
                newEvent.TargetSORTDATE = TargetSORTDATE;
                newEvent.PLACESUMMARY = TravelMethod;
                newEvent.PLACEDETAIL = PlaceDetail;
                newEvent.DESCRIPTION = "";
                newEvent.HadChanges = HadChanges;
                AssertedTargetModelVM EventPerson = ApplyPersonToEvent(docSubj, newEvent, false);
                EventPerson.ISPRINCIPAL = true;

                if (String.IsNullOrEmpty(EventPerson.Role1))
                {
                    EventPerson.Role1 = "Deceased";
                    EventPerson.ROLE1CODE = EEventRole.Deceased;
                }
                EventPerson.REMARKS = GetRemarksDetail(docSubj);
                EventPerson.Page = GetPageDetail(docSubj);
                EventPerson.Line = GetLineDetail(docSubj);
                EventPerson.Column = GetColumnDetail(docSubj);
                EventPerson.ISPRINCIPAL = true;
                EventPerson.AGE = GetAge(docSubj);
                AddSourceDetail(docSubj, EventPerson, groupClass);

                EventPerson.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Completes the main event in place as an education record, and returns true whenever the
        /// subject is a person and a main event exists. An empty title becomes "Education", an
        /// empty place summary is copied from the document, and the place detail becomes the school
        /// name.
        /// </summary>
        private bool BuildEducationEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent)
        {
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;
            ETemplateGroupClass groupClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            if (mainEvent == null)
                return false;
            
            if (String.IsNullOrEmpty(mainEvent.TargetTitle))
            {
                mainEvent.TargetTitle = "Education";
                mainEvent.TargetTypeName = "Education";
            }

            if (String.IsNullOrEmpty(mainEvent.PLACESUMMARY))
            {
                mainEvent.PLACESUMMARY = _DocDataVM.PLACESUMMARY;
            }

            // The subject's own school name is preferred. The document-wide common value is read
            // only when the subject's value is empty after trimming.
            string school = GetDetailStringValue(docSubj, ContentDir.SchoolName, ETemplateCommonInfoType.SCHOOL_NAME).Trim();
            if (String.IsNullOrEmpty(school))
                school = GetCommonStringValue(ContentDir.cSchoolName, ETemplateCommonInfoType.SCHOOL_NAME).Trim();
            // When neither source names a school, the main event's existing place detail is left
            // as it is.
            if (!string.IsNullOrEmpty(school))
            {
                mainEvent.PLACEDETAIL = school;
            }

            // The description is always cleared, even if the main event already had one.
            mainEvent.DESCRIPTION = "";

            // From here on, the person link is filled the same way as in the other builders. Role1
            // becomes Principal only when it is empty.
            AssertedTargetModelVM EventPerson = ApplyPersonToEvent(docSubj, mainEvent, false);
            EventPerson.ISPRINCIPAL = true;
            if (string.IsNullOrEmpty(EventPerson.Role1))
            {
                EventPerson.Role1 = "Principal";
                EventPerson.ROLE1CODE = EEventRole.Principal;
            }
            EventPerson.REMARKS = GetRemarksDetail(docSubj);
            EventPerson.Page = GetPageDetail(docSubj);
            EventPerson.Line = GetLineDetail(docSubj);
            EventPerson.Column = GetColumnDetail(docSubj);
            EventPerson.ISPRINCIPAL = true;
            EventPerson.AGE = GetAge(docSubj);
            AddSourceDetail(docSubj, EventPerson, groupClass);
            EventPerson.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;
            return true;
        }

        /// <summary>
        /// Completes the main event in place with no type-specific data. An empty title takes the
        /// event type record's name, an empty place summary comes from the document, and the
        /// description is cleared. It returns true for any person with a main event.
        /// </summary>
        private bool BuildGenericEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent)
        {
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;
            ETemplateGroupClass groupClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            if (mainEvent == null)
                return false;

            if (String.IsNullOrEmpty(mainEvent.TargetTitle))
            {
                // When the title is empty, mainEvent.eventTypeRec is read here, so it must be set
                // on the main event.
                mainEvent.TargetTitle = mainEvent.eventTypeRec.EVENTTYPENAME;
                mainEvent.TargetTypeName = mainEvent.eventTypeRec.EVENTTYPENAME;
            }

            if (String.IsNullOrEmpty(mainEvent.PLACESUMMARY))
            {
                mainEvent.PLACESUMMARY = _DocDataVM.PLACESUMMARY;
            }
            // The place detail is not touched, but the description is always reset to empty.
            mainEvent.DESCRIPTION = "";

            AssertedTargetModelVM EventPerson = ApplyPersonToEvent(docSubj, mainEvent, false);
            EventPerson.ISPRINCIPAL = true;
            if (string.IsNullOrEmpty(EventPerson.Role1))
            {
                EventPerson.Role1 = "Principal";
                EventPerson.ROLE1CODE = EEventRole.Principal;
            }
            EventPerson.REMARKS = GetRemarksDetail(docSubj);
            EventPerson.Page = GetPageDetail(docSubj);
            EventPerson.Line = GetLineDetail(docSubj);
            EventPerson.Column = GetColumnDetail(docSubj);
            EventPerson.ISPRINCIPAL = true;
            EventPerson.AGE = GetAge(docSubj);
            AddSourceDetail(docSubj, EventPerson, groupClass);
            EventPerson.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

            return true;
        }

        /// <summary>
        /// Fills the main event in place for land records. The description becomes the longest of
        /// the property descriptions read under three template group types: BLM, patent rights and
        /// homestead. It returns true for any person with a main event, even when no description is
        /// found.
        /// </summary>
        private bool BuildLandEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent)
        {
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;
            ETemplateGroupClass groupClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            if (mainEvent == null)
                return false;

            // Each candidate replaces the description only if it is non-empty and longer. For
            // example, a current "Lot 4" (5 chars) is replaced by a BLM value "NW 1/4 Sec 12" (13
            // chars), and a homestead value "Sec 12" (6 chars) then leaves it unchanged.
            string descr = GetDetailStringValue(docSubj, ContentDir.PropertyDesc, ETemplateGroupType.USBLM);
            // The length comparison reads mainEvent.DESCRIPTION.Length, so the main event's
            // description must be non-null on entry.
            if (!String.IsNullOrEmpty(descr) && (descr.Length > mainEvent.DESCRIPTION.Length))
            {
                mainEvent.DESCRIPTION = descr;
            }

            descr = GetDetailStringValue(docSubj, ContentDir.PropertyDesc, ETemplateGroupType.USPatentRights);
            if (!String.IsNullOrEmpty(descr) && (descr.Length > mainEvent.DESCRIPTION.Length))
            {
                mainEvent.DESCRIPTION = descr;
            }

            descr = GetDetailStringValue(docSubj, ContentDir.PropertyDesc, ETemplateGroupType.USHomestead);
            if (!String.IsNullOrEmpty(descr) && (descr.Length > mainEvent.DESCRIPTION.Length))
            {
                mainEvent.DESCRIPTION = descr;
            }

            // The document's place summary is used only when the main event has none.
            if (String.IsNullOrEmpty(mainEvent.PLACESUMMARY))
            {
                mainEvent.PLACESUMMARY = _DocDataVM.PLACESUMMARY;
            }

            AssertedTargetModelVM EventPerson = ApplyPersonToEvent(docSubj, mainEvent, false);
            EventPerson.ISPRINCIPAL = true;
            if (string.IsNullOrEmpty(EventPerson.Role1))
            {
                EventPerson.Role1 = "Principal";
                EventPerson.ROLE1CODE = EEventRole.Principal;
            }
            EventPerson.REMARKS = GetRemarksDetail(docSubj);
            EventPerson.Page = GetPageDetail(docSubj);
            EventPerson.Line = GetLineDetail(docSubj);
            EventPerson.Column = GetColumnDetail(docSubj);
            EventPerson.ISPRINCIPAL = true;
            EventPerson.AGE = GetAge(docSubj);
            AddSourceDetail(docSubj, EventPerson, groupClass);
            EventPerson.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

            return true;
        }

        /// <summary>
        /// Fills the main event in place for tax records. Only the BLM property description is
        /// read, and it overwrites the description whenever it is non-empty, with no length
        /// comparison. The place summary is not changed.
        /// </summary>
        private bool BuildTaxEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent)
        {
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;
            ETemplateGroupClass groupClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            if (mainEvent == null)
                return false;

            string descr = GetDetailStringValue(docSubj, ContentDir.PropertyDesc, ETemplateGroupType.USBLM);
            if (!String.IsNullOrEmpty(descr))
            {
                mainEvent.DESCRIPTION = descr;
            }

            AssertedTargetModelVM EventPerson = ApplyPersonToEvent(docSubj, mainEvent, false);
            EventPerson.ISPRINCIPAL = true;
            if (string.IsNullOrEmpty(EventPerson.Role1))
            {
                EventPerson.Role1 = "Principal";
                EventPerson.ROLE1CODE = EEventRole.Principal;
            }
            EventPerson.REMARKS = GetRemarksDetail(docSubj);
            EventPerson.Page = GetPageDetail(docSubj);
            EventPerson.Line = GetLineDetail(docSubj);
            EventPerson.Column = GetColumnDetail(docSubj);
            EventPerson.ISPRINCIPAL = true;
            EventPerson.AGE = GetAge(docSubj);
            AddSourceDetail(docSubj, EventPerson, groupClass);
            EventPerson.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

            return true;
        }

        /// <summary>
        /// Produces a naturalization event. When UseMainEvent is set and a main event exists, that
        /// event is reused and gets the court name as its place detail. Otherwise a new
        /// Naturalization event is created, dated from the subject's naturalization year and placed
        /// at the main event's place. It returns false when a date is needed but missing.
        /// </summary>
        private bool BuildNaturalizationEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent, bool UseMainEvent, out AssertedTargetModelVM newEvent)
        {
            newEvent = null;
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;
            ETemplateGroupClass groupClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            if (mainEvent != null)
            {
                // If the main event is already a naturalization and reuse was not requested,
                // nothing is built, so no second naturalization event appears.
                if (mainEvent.TargetTypeCode.GetValueOrDefault() == EEventType.Naturalization && !UseMainEvent)
                    return false;
            }
            string NatDate = GetNaturalizationYearDetail(docSubj);
            string place = GetDetailStringValue(docSubj, ContentDir.CourtName, ETemplateDetailType.CourtName);

            // Requesting reuse is enough to continue, even when no naturalization year was
            // recorded.
            if (!string.IsNullOrEmpty(NatDate) || UseMainEvent)
            {
                if (UseMainEvent && mainEvent != null)
                {
                    newEvent = mainEvent;
                    // An empty court name keeps the reused event's existing place detail, whereas
                    // a new event takes the court name even when it is empty.
                    if (!string.IsNullOrEmpty(place))
                    {
                        newEvent.PLACEDETAIL = place;
                    }
                }
                else
                {
                    newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, EEventType.Naturalization));

                    int TargetSORTDATE;
                    string TargetDATE;
                    TargetDATE = FormatDate(NatDate, out TargetSORTDATE, out string TargetSORTSTRING);
                    newEvent.TargetDATE = TargetDATE;
                    newEvent.TargetSORTDATE = TargetSORTDATE;
                    // With no main event, the new event's place summary is empty and GetEventPlace
                    // is not called.
                    newEvent.PLACESUMMARY = mainEvent == null ? String.Empty : GetEventPlace(mainEvent);
                    newEvent.PLACEDETAIL = place;
                }
                // The description is cleared on both paths, including on a reused main event.
                newEvent.DESCRIPTION = "";
                AssertedTargetModelVM EventPerson = ApplyPersonToEvent(docSubj, newEvent, false);
                EventPerson.ISPRINCIPAL = true;
                // On a new event the role is always set to Principal, while on a reused main event
                // an existing role is kept.
                if (!UseMainEvent || String.IsNullOrEmpty(EventPerson.Role1))
                {
                    EventPerson.Role1 = "Principal";
                    EventPerson.ROLE1CODE = EEventRole.Principal;
                }
                EventPerson.REMARKS = GetRemarksDetail(docSubj);
                EventPerson.Page = GetPageDetail(docSubj);
                EventPerson.Line = GetLineDetail(docSubj);
                EventPerson.Column = GetColumnDetail(docSubj);
                EventPerson.ISPRINCIPAL = true;
                EventPerson.AGE = GetAge(docSubj);
                AddSourceDetail(docSubj, EventPerson, groupClass);

                EventPerson.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Produces an immigration event in the same way as the naturalization builder. It either
        /// reuses the main event when UseMainEvent is set, or creates a new Immigration event dated
        /// from the subject's immigration year. The ship name, when present, becomes the
        /// description.
        /// </summary>
        private bool BuildImmigrationEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent, bool UseMainEvent, out AssertedTargetModelVM newEvent)
        {
            newEvent = null;
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;
            ETemplateGroupClass groupClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            if (mainEvent != null)
            {
                // A main event that is already an immigration is only reused, never duplicated,
                // unless UseMainEvent is set.
                if (mainEvent.TargetTypeCode.GetValueOrDefault() == EEventType.Immigration && !UseMainEvent)
                    return false;
            }
            string ImmDate = GetImmigrationYearDetail(docSubj);

            string shipName = GetCommonStringValue(ContentDir.cShipName, ETemplateCommonInfoType.SHIPNAME);
            // For example, ship "Oceanic" gives the description "on the ship: Oceanic". An empty
            // ship name stays empty.
            if (!String.IsNullOrEmpty(shipName))
                shipName = "on the ship: " + shipName;
            
            if (!string.IsNullOrEmpty(ImmDate) || UseMainEvent)
            {
                if (UseMainEvent && mainEvent != null)
                {
                    // The main event is reused as it is, and only its description and person link
                    // are changed below.
                    newEvent = mainEvent; //a primary event for this doc
                }
                else
                {
                    newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, EEventType.Immigration));

                    int TargetSORTDATE;
                    string TargetDATE;
                    TargetDATE = FormatDate(ImmDate, out TargetSORTDATE, out string TargetSORTSTRING);
                    newEvent.TargetDATE = TargetDATE;
                    newEvent.TargetSORTDATE = TargetSORTDATE;
                    // The new event's place summary is taken from the main event through
                    // GetEventPlace.
                    newEvent.PLACESUMMARY = GetEventPlace(mainEvent);
                }
                // The description is overwritten on both paths, so with no ship name a reused main
                // event loses its previous description.
                newEvent.DESCRIPTION = shipName;
                AssertedTargetModelVM EventPerson = ApplyPersonToEvent(docSubj, newEvent, false);
                EventPerson.ISPRINCIPAL = true;
                // The role is forced to Principal on a new event, and defaulted only when empty on
                // a reused one.
                if (!UseMainEvent || String.IsNullOrEmpty(EventPerson.Role1))
                {
                    EventPerson.Role1 = "Principal";
                    EventPerson.ROLE1CODE = EEventRole.Principal;
                }
                EventPerson.REMARKS = GetRemarksDetail(docSubj);
                EventPerson.Page = GetPageDetail(docSubj);
                EventPerson.Line = GetLineDetail(docSubj);
                EventPerson.Column = GetColumnDetail(docSubj);
                EventPerson.ISPRINCIPAL = true;
                EventPerson.AGE = GetAge(docSubj);
                AddSourceDetail(docSubj, EventPerson, groupClass);

                EventPerson.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Rewrites the main event in place as a travel or arrival record. The date comes from
        /// GetArrivalDate for Immigration events and from GetTravelDate otherwise. The description
        /// is built from the ship and departure port. It returns false when no date is found.
        /// </summary>
        private bool BuildTravelEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent)
        {
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;
            ETemplateGroupClass groupClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            string TravelDate;
            // mainEvent is dereferenced here without a null check, so callers must pass a main
            // event. For an Immigration event, the title and type name are changed before the date
            // check, so they stay changed even when the method returns false.
            if (mainEvent.TargetTypeCode.GetValueOrDefault() == EEventType.Immigration)
            {
                mainEvent.TargetTitle = "Immigration";
                mainEvent.TargetTypeName = "Immigration";
                TravelDate = GetArrivalDate(mainEvent);
            }
            else
                TravelDate = GetTravelDate(mainEvent);

            string shipName = GetCommonStringValue(ContentDir.cShipName, ETemplateCommonInfoType.SHIPNAME);
            if (!String.IsNullOrEmpty(shipName))
                shipName = "on the ship: " + shipName;
            string departurePort = GetCommonStringValue(ContentDir.cDeparturePort, ETemplateCommonInfoType.DEPARTURE_PT);
            string arrivalPort= GetCommonStringValue(ContentDir.cArrivalPort, ETemplateCommonInfoType.ARRIVAL_PT);

            if (!string.IsNullOrEmpty(TravelDate))
            {
                int TargetSORTDATE;
                string TargetDATE;
                TargetDATE = FormatDate(TravelDate, out TargetSORTDATE, out string TargetSORTSTRING);
                mainEvent.TargetDATE = TargetDATE;
                mainEvent.TargetSORTDATE = TargetSORTDATE;
                if (String.IsNullOrEmpty(mainEvent.PLACESUMMARY) && !string.IsNullOrEmpty(arrivalPort))
                {
                    //only populate if no PlaceSummary to avoid masking evidence of sort of departure port
                    mainEvent.PLACESUMMARY = arrivalPort;
                }
                // The place detail is cleared, and any port text is carried in the description
                // instead.
                mainEvent.PLACEDETAIL = "";
                // For example, ship "Oceanic" and departure "Queenstown" give "on the ship:
                // Oceanic (from Queenstown)".
                mainEvent.DESCRIPTION = shipName;
                if (!string.IsNullOrEmpty(departurePort))
                {
                    mainEvent.DESCRIPTION += String.Format(" (from {0})", departurePort);
                }

                AssertedTargetModelVM EventPerson = ApplyPersonToEvent(docSubj, mainEvent, false);
                EventPerson.ISPRINCIPAL = true;
                if (string.IsNullOrEmpty(EventPerson.Role1))
                {
                    EventPerson.Role1 = "Principal";
                    EventPerson.ROLE1CODE = EEventRole.Principal;
                }
                EventPerson.REMARKS = GetRemarksDetail(docSubj);
                EventPerson.Page = GetPageDetail(docSubj);
                EventPerson.Line = GetLineDetail(docSubj);
                EventPerson.Column = GetColumnDetail(docSubj);
                EventPerson.ISPRINCIPAL = true;
                EventPerson.AGE = GetAge(docSubj);
                AddSourceDetail(docSubj, EventPerson, groupClass);

                EventPerson.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Fills the main event in place from the subject's emigration details: the destination
        /// port and the last residence. It returns false when both are empty. Otherwise it clears
        /// the place detail and writes a description such as "Last resided: Bergen; Destination:
        /// New York".
        /// </summary>
        private bool BuildEmigrationEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent)
        {
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;
            ETemplateGroupClass groupClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            if (mainEvent == null)
                return false;
            
            // The destination is built as a place summary from the EmigrationPortDestn info type.
            // Its sort string and physical-place flag are not used.
            string destination = BuildDocSubjPlaceSummary(docSubj, ETemplateInfoType.EmigrationPortDestn, false, out string sortString, out bool isPhysical);
            string residence = GetDetailStringForInfoType(docSubj, ETemplateInfoType.EmigrationLastResidence, null);
            // Trimming before the emptiness check makes a whitespace-only destination count as
            // missing.
            destination = destination.Trim();
            if (!String.IsNullOrEmpty(destination) || !string.IsNullOrEmpty(residence))
            {
                mainEvent.PLACEDETAIL = "";
                mainEvent.DESCRIPTION = "";
                // The "; " separator is added only when both parts are present, so a single part
                // has no trailing separator.
                if (!string.IsNullOrEmpty(residence))
                {
                    mainEvent.DESCRIPTION = String.Format("Last resided: {0}", residence);
                    if (!String.IsNullOrEmpty(destination))
                        mainEvent.DESCRIPTION += "; ";
                }
                if (!String.IsNullOrEmpty(destination))
                    mainEvent.DESCRIPTION += String.Format("Destination: {0}", destination);

                AssertedTargetModelVM EventPerson = ApplyPersonToEvent(docSubj, mainEvent, false);
                EventPerson.ISPRINCIPAL = true;
                if (string.IsNullOrEmpty(EventPerson.Role1))
                {
                    EventPerson.Role1 = "Principal";
                    EventPerson.ROLE1CODE = EEventRole.Principal;
                }
                EventPerson.REMARKS = GetRemarksDetail(docSubj);
                EventPerson.Page = GetPageDetail(docSubj);
                EventPerson.Line = GetLineDetail(docSubj);
                EventPerson.Column = GetColumnDetail(docSubj);
                EventPerson.ISPRINCIPAL = true;
                EventPerson.AGE = GetAge(docSubj);
                AddSourceDetail(docSubj, EventPerson, groupClass);

                EventPerson.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Produces a military service event. A branch, a war, an enlistment date or a veteran flag
        /// of "1" is enough, but a discharge date on its own is not. The event date becomes an
        /// enlistment-to-discharge range, and the event is either the reused main event or a new
        /// MilitaryService event.
        /// </summary>
        private bool BuildMilitaryServiceEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent, bool UseMainEvent, out AssertedTargetModelVM newEvent)
        {
            newEvent = null;
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
                return false;
            ETemplateGroupClass groupClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            if (mainEvent != null)
            {
                // A main event that is already military service blocks a second one unless reuse
                // was requested.
                if (mainEvent.TargetTypeCode.GetValueOrDefault() == EEventType.MilitaryService && !UseMainEvent)
                    return false;
            }
            string EnlistDate = GetDetailStringValue(docSubj, ContentDir.EnlistmentDate, ETemplateDetailType.EnlistmentDate);
            string DischDate = GetDetailStringValue(docSubj, ContentDir.DischargeDate, ETemplateDetailType.DischargeDate);
            string Branch = GetDetailStringValue(docSubj, ContentDir.MilitarySvcBranch, ETemplateDetailType.MilitarySvcBranch);
            string MeansOfEntry = GetDetailStringValue(docSubj, ContentDir.MilitaryMeansOfEntry, ETemplateDetailType.OptionValue);
            // Veteran status is true only when the yes/no detail equals "1".
            bool IsVeteran = GetDetailStringValue(docSubj, ContentDir.Veteran, ETemplateDetailType.YesNoValue) == "1";
            string War = GetDetailStringValue(docSubj, ContentDir.WhichWar, ETemplateDetailType.WhichWar);

            if ((!string.IsNullOrEmpty(Branch) || !string.IsNullOrEmpty(War) || !string.IsNullOrEmpty(EnlistDate) || IsVeteran))
            {
                // With neither date present, the main event's date is kept, or an empty string
                // when there is no main event.
                string TravelDate = mainEvent == null ? string.Empty : mainEvent.TargetDATE; //If no enlistment or discharge date, just use main travel event date
                // For example, enlistment "1917" alone gives "From 1917", discharge "1919" alone
                // gives "To 1919", and both give "From 1917 To 1919".
                if (!string.IsNullOrEmpty(EnlistDate) && string.IsNullOrEmpty(DischDate))
                {
                    TravelDate = String.Format("From {0}", EnlistDate).Trim();
                }
                else if (string.IsNullOrEmpty(EnlistDate) && !String.IsNullOrEmpty(DischDate))
                {
                    TravelDate = String.Format("To {1}", EnlistDate, DischDate).Trim();
                }
                else if (!string.IsNullOrEmpty(EnlistDate) && !String.IsNullOrEmpty(DischDate))
                {
                    TravelDate = String.Format("From {0} To {1}", EnlistDate, DischDate).Trim();
                }
                if (UseMainEvent && mainEvent != null)
                {
                    newEvent = mainEvent;
                }
                else
                {
                    newEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, EEventType.MilitaryService));
                }
                // The date is reformatted on both paths, so a reused main event's date is replaced
                // by the range text when a range exists.
                newEvent.TargetDATE = FormatDate(TravelDate, out int TargetSORTDATE, out string TargetSORTSTRING);
                newEvent.TargetSORTDATE = TargetSORTDATE;
                string PlaceDetail = "";
                string Descr = "";
                // A branch replaces the war text rather than being added to it. For example, war
                // "World War I" with branch "Navy" gives the description "Navy".
                if (!string.IsNullOrEmpty(War))
                {
                    Descr = String.Format("Served in: {0}", War).Trim();
                }
                if (!string.IsNullOrEmpty(Branch))
                {
                    Descr = Branch;
                }
                // The place summary is recomputed from the main event even when the new event is
                // the main event itself, and the place detail is always cleared.
                newEvent.PLACESUMMARY = mainEvent == null ? string.Empty : GetEventPlace(mainEvent);
                newEvent.PLACEDETAIL = PlaceDetail;
                newEvent.DESCRIPTION = Descr;
                
                AssertedTargetModelVM EventPerson = ApplyPersonToEvent(docSubj, newEvent, false);
                EventPerson.ISPRINCIPAL = true;
                // As in the other reuse-capable builders, a new event always gets the Principal
                // role, and a reused one keeps any existing role.
                if (!UseMainEvent || String.IsNullOrEmpty(EventPerson.Role1))
                {
                    EventPerson.Role1 = "Principal";
                    EventPerson.ROLE1CODE = EEventRole.Principal;
                }
                EventPerson.REMARKS = GetRemarksDetail(docSubj);
                EventPerson.Page = GetPageDetail(docSubj);
                EventPerson.Line = GetLineDetail(docSubj);
                EventPerson.Column = GetColumnDetail(docSubj);
                EventPerson.ISPRINCIPAL = true;
                EventPerson.AGE = GetAge(docSubj);
                AddSourceDetail(docSubj, EventPerson, groupClass);

                EventPerson.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;
                return true;
            }
            else
                return false;
        }
    }
}
