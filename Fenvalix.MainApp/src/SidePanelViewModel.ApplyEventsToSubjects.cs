/*
 * Copies an event's date and place onto its principal subjects when those subjects' matching
 * birth, marriage or death fields are still blank. For each event item shown in the panel, it
 * picks out the principal participants and finds each one among the current document's subjects.
 * It then asks the user before changing anything, unless the auto-fill option is on. Accepted
 * values are written both to the subject and to that subject's row in the document's detail
 * records, so the two copies stay in step.
 */
using System;
using System.Linq;
using System.Windows;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp
{
	public partial class SidePanelViewModel : FenvalixPanelViewModel
	{
		/// <summary>
		/// Each of these three codes is compared with an event's TargetTypeCode to choose which
		/// numbered subject fields it fills: this one fills EVENT1, the next EVENT2 and the last
		/// EVENT3.
		/// </summary>
		private const long BirthTypeCode = 50921392429831852L;
		private const long MarriageTypeCode = 50921392431732041L;
		private const long DeathTypeCode = 50921392431870872L;

		/// <summary>
		/// Changes only fields that are empty. A subject's existing date or location is never
		/// overwritten, so running this again over the same events offers nothing new.
		/// </summary>
		private void ApplyEventsToSubjects()
		{
		    // When the current document holds no events, the method returns before looking at the
		    // panel's event items.
		    if (this._DataService.GetCurrentDocument().Events.Count<AssertedTargetModelVM>() <= 0)
		        return;
		    foreach (var eventItem in _EventItemsSet)
		    {
		        // Each grid row's model wraps the asserted event, which carries the type code,
		        // date, place summary and participant groups used below.
		        var assertedTargetModelVM = (eventItem.Model as EventGridModel).SourceObject as AssertedTargetModelVM;
		        // Main events are skipped, and so are events whose type code is not one of the
		        // three vital-event codes.
		        if (!assertedTargetModelVM.IsMainEvent && (assertedTargetModelVM.TargetTypeCode == BirthTypeCode
		                                                   || assertedTargetModelVM.TargetTypeCode == MarriageTypeCode
		                                                   || assertedTargetModelVM.TargetTypeCode == DeathTypeCode))
		        {
		            foreach (var assertionSubject in assertedTargetModelVM.SubGroups)
		            {
		                // Only principal participants have their vital fields filled; other roles
		                // in the same event are left alone.
		                if (assertionSubject.ISPRINCIPAL)
		                {
		                    foreach (var subject in this._DataService.GetCurrentDocument().DocSubjects)
		                    {
		                        // These values are reset for every document subject, so a decision
		                        // made for one subject never carries over to the next.
		                        bool flag1 = false;
		                        bool flag2 = false;
		                        var flag = false;
		                        var empty1 = String.Empty;
		                        if (subject.Subject.SUBJECTID == assertionSubject.SUBJECT1ID)
		                        {
		                            string name = subject.NAME;
		                            switch (assertedTargetModelVM.TargetTypeCode)
		                            {
		                                case BirthTypeCode:
		                                    // flag1 is set only when the subject's date is blank
		                                    // and the event has a date to offer; flag2 applies the
		                                    // same test to the location.
		                                    flag1 = String.IsNullOrEmpty(subject.Subject.EVENT1DATE) &&
		                                            !String.IsNullOrEmpty(assertedTargetModelVM.TargetDATE);
		                                    flag2 = String.IsNullOrEmpty(subject.Subject.EVENT1LOCATION) &&
		                                            !String.IsNullOrEmpty(assertedTargetModelVM.PLACESUMMARY);
		                                    empty1 = "birth";
		                                    break;
		                                case MarriageTypeCode:
		                                    flag1 = String.IsNullOrEmpty(subject.Subject.EVENT2DATE) &&
		                                            !String.IsNullOrEmpty(assertedTargetModelVM.TargetDATE);
		                                    flag2 = String.IsNullOrEmpty(subject.Subject.EVENT2LOCATION) &&
		                                            !String.IsNullOrEmpty(assertedTargetModelVM.PLACESUMMARY);
		                                    empty1 = "marriage";
		                                    break;
		                                case DeathTypeCode:
		                                    flag1 = String.IsNullOrEmpty(subject.Subject.EVENT3DATE) &&
		                                            !String.IsNullOrEmpty(assertedTargetModelVM.TargetDATE);
		                                    flag2 = String.IsNullOrEmpty(subject.Subject.EVENT3LOCATION) &&
		                                            !String.IsNullOrEmpty(assertedTargetModelVM.PLACESUMMARY);
		                                    empty1 = "death";
		                                    break;
		                            }

		                            var empty2 = String.Empty;
		                            // If neither field is both blank on the subject and present on
		                            // the event, no prompt is shown and nothing changes for this
		                            // subject.
		                            if (flag1 || flag2)
		                            {
		                                // Builds the wording and the new value for the prompt. For
		                                // example, if both fields qualify, str becomes "date and
		                                // location" and empty2 becomes the event date, then ", ",
		                                // then the place summary.
		                                var str = "";
		                                if (flag1)
		                                {
		                                    str = "date";
		                                    empty2 = assertedTargetModelVM.TargetDATE;
		                                    if (flag2)
		                                    {
		                                        str += " and location";
		                                        empty2 = assertedTargetModelVM.TargetDATE + ", " + assertedTargetModelVM.PLACESUMMARY;
		                                    }
		                                }
		                                else if (flag2)
		                                {
		                                    str = "location";
		                                    empty2 = assertedTargetModelVM.PLACESUMMARY;
		                                }

		                                // With AutoFillVitalsIfBlank on, the update goes ahead
		                                // without a prompt. Otherwise the user sees a Yes/No box
		                                // with No as the default, such as "Do you want to update
		                                // Ann's birth date?" followed by the new value on a second
		                                // line.
		                                flag = _ConfigService.GetOptions().AutoFillVitalsIfBlank ? true :  _DialogService.ShowYesNoMessage(string.Format("Do you want to update {0}'s {1} {2}?" + Environment.NewLine + "New Value: {3}", name, empty1, str, empty2), "Subject Event Change", MessageBoxButtonDefault.No, null);
		                                if (flag)
		                                {
		                                    var records = this._DataService.GetCurrentDocument().DetailContent.Records;
		                                    dynamic docContentRecord = null;
		                                    // The loop does not stop at the first match, so if
		                                    // several records share the subject's ID, the last one
		                                    // is the one updated. If none match, docContentRecord
		                                    // stays null and only the subject object is changed.
		                                    foreach (dynamic item in records)
		                                    {
		                                        if (item.SubjectID == subject.Subject.SUBJECTID)
		                                            docContentRecord = item;
		                                    }

		                                    // Every branch writes the date only when flag1 holds
		                                    // and the location only when flag2 holds, so a field
		                                    // that already had a value is left as it was even if
		                                    // the user said yes. Each continue moves on to the
		                                    // next document subject.
		                                    switch (assertedTargetModelVM.TargetTypeCode)
		                                    {
		                                        case BirthTypeCode:
		                                            if (flag1)
		                                            {
		                                                // The record is a dynamic object indexed by field
		                                                // name, so its key string must match the subject
		                                                // property being set.
		                                                subject.Subject.EVENT1DATE = assertedTargetModelVM.TargetDATE;
		                                                if (docContentRecord != null)
		                                                    docContentRecord["EVENT1DATE"] = assertedTargetModelVM.TargetDATE;
		                                            }

		                                            if (!flag2)
		                                                continue;
		                                            subject.Subject.EVENT1LOCATION = assertedTargetModelVM.PLACESUMMARY;
		                                            if (docContentRecord == null)
		                                                continue;
		                                            // The record is updated after the subject, and only
		                                            // when a matching record was found.
		                                            docContentRecord["EVENT1LOCATION"] = assertedTargetModelVM.PLACESUMMARY;
		                                            continue;
		                                        case MarriageTypeCode:
		                                            if (flag1)
		                                            {
		                                                // Marriage events fill the EVENT2 fields the same
		                                                // way birth events fill EVENT1.
		                                                subject.Subject.EVENT2DATE = assertedTargetModelVM.TargetDATE;
		                                                if (docContentRecord != null)
		                                                    docContentRecord["EVENT2DATE"] = assertedTargetModelVM.TargetDATE;
		                                            }

		                                            if (!flag2)
		                                                continue;
		                                            subject.Subject.EVENT2LOCATION = assertedTargetModelVM.PLACESUMMARY;
		                                            if (docContentRecord == null)
		                                                continue;
		                                            docContentRecord["EVENT2LOCATION"] = assertedTargetModelVM.PLACESUMMARY;
		                                            continue;
		                                        case DeathTypeCode:
		                                            if (flag1)
		                                            {
		                                                // Death events fill the EVENT3 fields.
		                                                subject.Subject.EVENT3DATE = assertedTargetModelVM.TargetDATE;
		                                                if (docContentRecord != null)
		                                                    docContentRecord["EVENT3DATE"] = assertedTargetModelVM.TargetDATE;
		                                            }

		                                            if (!flag2)
		                                                continue;
		                                            subject.Subject.EVENT3LOCATION = assertedTargetModelVM.PLACESUMMARY;
		                                            if (docContentRecord == null)
		                                                continue;
		                                            docContentRecord["EVENT3LOCATION"] = assertedTargetModelVM.PLACESUMMARY;
		                                            continue;
		                                        // Any other type code leaves both the subject and
		                                        // the record unchanged.
		                                        default:
		                                            continue;
		                                    }
		                                }
		                            }
		                        }
		                    }
		                }
		            }
		        }
		    }
		}
	}
}
