/*
 * Builds export models for events, their participants and media from a tree of grid records,
 * writes per-person event summary text from subject detail fields, and fills event dates through a
 * chain of fallbacks. Tree nodes are dispatched on ExportTypeCode, and a node's IsChecked flag
 * decides whether it, and often its subtree, is exported. PersonStatusChange keeps event check
 * boxes in step with their participants, and ReorderEvents renumbers the Events collection. Every
 * date path sends raw text through FormatDate, which turns it into display text plus an integer
 * sort key; the event date is taken from subject detail first, then the arrival date, then
 * document-wide info.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Data.Filtering;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Text;
using System.Windows;
using System.Windows.Documents;
using static Fenvalix.DataService.Wrappers.TreeGridRecordVM;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Event Service
    /// </summary>
    /// 
    # region EventService
    public partial class EventService : IEventService
    {
        # region Summary
        /// <summary>
        /// Appends one formatted line ending in a newline, but only when both the value and the
        /// format are non-empty, so missing fields leave no blank "Label: " lines behind.
        /// </summary>
        void UpdateEventSummary(StringBuilder sb, string strformat, string strvalue)
        {
            if (!string.IsNullOrEmpty(strvalue) && !string.IsNullOrEmpty(strformat))
            {
                sb.Append(string.Format(strformat, strvalue));
                sb.Append(Environment.NewLine);
            }
        }
        /// <summary>
        /// Builds comma-joined runs on a single line. The caller ends the run with a newline,
        /// because this method never adds one.
        /// </summary>
        void UpdateEventSummary2(StringBuilder sb, string strformat, string strvalue) // concats with ", " and doesn't have appended NL
        {
            if (!string.IsNullOrEmpty(strvalue) && !string.IsNullOrEmpty(strformat))
            {
                // A ", " separator is added only when the builder already holds text and that text
                // doesn't end a line. For example, Section "4" then Lot "12" gives "Section: 4,
                // Lot: 12", while the first field after a newline gets no leading comma.
                if (sb.Length > 0 && !sb.ToString().EndsWith(Environment.NewLine))
                {
                    sb.Append(", ");
                }
                sb.Append(string.Format(strformat, strvalue));
            }
        }
        /// <summary>
        /// Appends type-specific detail lines to evtPerson.EventSummary. Principals get fields
        /// chosen by the document template or by the event type, and non-principals get only an
        /// inheritance line on will events. The builder is appended to and never cleared, so
        /// calling this twice for the same person repeats the lines.
        /// </summary>
        void FillNonCensusSummary(DocumentSubjectModelVM docSubj, AssertedTargetModelVM evt, AssertedTargetModelVM evtPerson)
        {
            // No summary is written for a participant who lacks either an actual name or a first
            // role.
            if (string.IsNullOrEmpty(evtPerson.ActualName) || string.IsNullOrEmpty(evtPerson.Role1))
            {
                return;
            }
            // A null template code is treated as 0, which matches neither of the two template
            // codes tested below, so the event-type switch decides.
            long docTemplate = this._DocDataVM.TEMPLATECODE ?? 0;
            if (evtPerson.ISPRINCIPAL)
            {
                // For these two template codes, the school fields are written in place of the
                // event-type fields, even when TargetTypeCode is set.
                if (docTemplate == 50922030588622310L || docTemplate == 80827563495178984L)
                {
                    UpdateEventSummary(evtPerson.EventSummary, "Year in school: {0}", GetDetailStringValue(docSubj, ContentDir.YearInSchool, 0, null));
                    UpdateEventSummary(evtPerson.EventSummary, "Offices held: {0}", GetDetailStringValue(docSubj, ContentDir.OfficesHeld, 0, null));
                    UpdateEventSummary(evtPerson.EventSummary, "Activities: {0}", GetDetailStringValue(docSubj, ContentDir.ActivitiesDesc, 0, null));
                }
                else if (evt.TargetTypeCode != null)
                {
                    switch (evt.TargetTypeCode)
                    {
                        case Constants.BURIAL_EVENTTYPE: // funeral
                            // The length is recorded before the comma-joined Section/Lot/Grave
                            // run, so that a closing newline is added only if at least one of
                            // those fields was written.
                            int nChars0 = evtPerson.EventSummary.Length;
                            UpdateEventSummary2(evtPerson.EventSummary, "Section: {0}", GetDetailStringValue(docSubj, ContentDir.SectionNumber, 0, null));
                            UpdateEventSummary2(evtPerson.EventSummary, "Lot: {0}", GetDetailStringValue(docSubj, ContentDir.LotNumber, 0, null));
                            UpdateEventSummary2(evtPerson.EventSummary, "Grave: {0}", GetDetailStringValue(docSubj, ContentDir.GraveNumber, 0, null));
                            // Without this newline, the next UpdateEventSummary call would start
                            // on the same line as the burial plot run.
                            if (evtPerson.EventSummary.Length > nChars0)
                            {
                                evtPerson.EventSummary.Append(Environment.NewLine);
                            } // terminate the line with NL if it contains any data fields
                            UpdateEventSummary(evtPerson.EventSummary, "Next of kin: {0}", GetDetailStringValue(docSubj, ContentDir.NextOfKin, 0, null));
                            // The cremated detail counts as true only when its trimmed,
                            // upper-cased value is exactly "1". Any other stored value writes
                            // nothing.
                            if (GetDetailValue(docSubj, ContentDir.Cremated, Constants.SUBJ_DOC_CREMATED_INFOTYPECODE).Trim().ToUpper() == "1") //'"Yes"/"No"/"Unknown"
                            {
                                UpdateEventSummary(evtPerson.EventSummary, "{0}", "Was cremated.");
                            }
                            break;
                        case Constants.DEATH_EVENTTYPE: // cremation
                            if (GetDetailValue(docSubj, ContentDir.Cremated, Constants.SUBJ_DOC_CREMATED_INFOTYPECODE).Trim().ToUpper() == "1") //'"Yes"/"No"/"Unknown"
                            {
                                UpdateCensusSummary2(evtPerson.EventSummary, "{0}", "Was cremated.");
                            }
                            break;
                        case Constants.GRADUATION_EVENTTYPE: // withdrawn
                            UpdateEventSummary(evtPerson.EventSummary, "Program of Study: {0}", GetDetailStringValue(docSubj, ContentDir.StudyProgram, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Level of study completed: {0}", GetDetailStringValue(docSubj, ContentDir.Accomplishment, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Honors and recognitions: {0}", GetDetailStringValue(docSubj, ContentDir.HonorsAndRecognitions, 0, null));
                            break;
                        case Constants.DEED_EVENTTYPE:
                        case Constants.LAND_EVENTTYPE:
                            UpdateEventSummary(evtPerson.EventSummary, "Name of Place: {0}", GetDetailStringValue(docSubj, ContentDir.PropertyName, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Size of Plot: {0}", GetDetailStringValue(docSubj, ContentDir.PlotSize, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Acres: {0}", GetDetailStringValue(docSubj, ContentDir.Acres, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Description: {0}", GetDetailStringValue(docSubj, ContentDir.PropertyDesc, 0, null));
                            // This works the same way as the burial run: Range, Township and
                            // Section share one comma-separated line, and the newline is added
                            // only if one of them was non-empty.
                            int nChars3 = evtPerson.EventSummary.Length;
                            UpdateEventSummary2(evtPerson.EventSummary, "Range: {0}", GetDetailStringValue(docSubj, ContentDir.RangeNumber, 0, null));
                            UpdateEventSummary2(evtPerson.EventSummary, "Township: {0}", GetDetailStringValue(docSubj, ContentDir.TownshipNumber, 0, null));
                            UpdateEventSummary2(evtPerson.EventSummary, "Section: {0}", GetDetailStringValue(docSubj, ContentDir.SectionNumber, 0, null));
                            if (evtPerson.EventSummary.Length > nChars3)
                            {
                                evtPerson.EventSummary.Append(Environment.NewLine);
                            }
                            break;
                        case Constants.EDUCATION_EVENTTYPE:
                            UpdateEventSummary(evtPerson.EventSummary, "Date of admission: {0}", GetDetailStringValue(docSubj, ContentDir.AdmissionDate, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Date of discharge: {0}", GetDetailStringValue(docSubj, ContentDir.DischargeDate, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Highest level completed: {0}", GetDetailStringValue(docSubj, ContentDir.SchoolGradeCompleted, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Year in school: {0}", GetDetailStringValue(docSubj, ContentDir.YearInSchool, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Program of study: {0}", GetDetailStringValue(docSubj, ContentDir.StudyProgram, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Financial assistance: {0}", GetDetailStringValue(docSubj, ContentDir.FinancialAssistance, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Offices held: {0}", GetDetailStringValue(docSubj, ContentDir.OfficesHeld, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Activities: {0}", GetDetailStringValue(docSubj, ContentDir.ActivitiesDesc, 0, null));
                            break;
                        case Constants.MARRIAGE_EVENTTYPE:
                            string maritalStatus = GetMaritalStatusDetail(docSubj);
                            string actualGiven = GetDetailStringValue(docSubj, ContentDir.ActualGiven, 0, null);
                            bool hideRole;
                            // GetRoleDetail can report that the role should be hidden. Blanking
                            // the role here makes the father and mother lines below skip, because
                            // both require a non-empty role.
                            string role = GetRoleDetail(docSubj, out hideRole);
                            if (hideRole)
                            {
                                role = "";
                            }
                            string fatherName = GetDetailStringValue(docSubj, ContentDir.FatherFullName, 0, null);
                            string motherName = GetDetailStringValue(docSubj, ContentDir.MotherFullName, 0, null);
                            GetDetailStringValue(docSubj, ContentDir.SpouseFullName, 0, null);
                            string summaryFormat;
                            // The actual given name goes into the label and the status becomes the
                            // value. For example, given "Mary" and status "Single" give "Marital
                            // Status (Mary): Single".
                            if (!string.IsNullOrEmpty(actualGiven) && !string.IsNullOrEmpty(maritalStatus))
                            {
                                summaryFormat = string.Format("Marital Status ({0}): ", actualGiven) + "{0}";
                                UpdateEventSummary(evtPerson.EventSummary, summaryFormat, maritalStatus);
                            }
                            UpdateEventSummary(evtPerson.EventSummary, "Number of Marriages: {0}", GetDetailStringValue(docSubj, ContentDir.MarriageNo, 0, null));
                            // The role labels the parent line. For example, role "Bride" with
                            // father name X writes "Father of Bride: X".
                            if (!string.IsNullOrEmpty(role) && !string.IsNullOrEmpty(fatherName))
                            {
                                summaryFormat = string.Format("Father of {0}: ", role) + "{0}";
                                UpdateEventSummary(evtPerson.EventSummary, summaryFormat, fatherName);
                            }
                            if (!string.IsNullOrEmpty(role) && !string.IsNullOrEmpty(motherName))
                            {
                                summaryFormat = string.Format("Mother of {0}: ", role) + "{0}";
                                UpdateEventSummary(evtPerson.EventSummary, summaryFormat, motherName);
                            }
                            UpdateEventSummary(evtPerson.EventSummary, "Spouse: {0}", GetDetailStringValue(docSubj, ContentDir.SpouseFullName, 0, null));
                            break;
                        case Constants.PROBATE_SETTLEMENT_EVENTTYPE:
                            UpdateEventSummary(evtPerson.EventSummary, "Action petitioned or reported: {0}", GetDetailStringValue(docSubj, ContentDir.General1, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Real Estate: {0}", GetDetailStringValue(docSubj, ContentDir.General2, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Personal Property: {0}", GetDetailStringValue(docSubj, ContentDir.General3, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Financial/Accounting: {0}", GetDetailStringValue(docSubj, ContentDir.General4, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Other information: {0}", GetDetailStringValue(docSubj, ContentDir.General5, 0, null));
                            break;
                        case Constants.TRAVEL_EVENTTYPE:
                            UpdateEventSummary(evtPerson.EventSummary, "Passage paid by: {0}", GetDetailStringValue(docSubj, ContentDir.PassagePaidBy, 0, null));
                            // As with the cremated flag, only a trimmed value of "1" adds the
                            // citizenship sentence.
                            if (GetDetailValue(docSubj, ContentDir.PlansToBeCitizen, Constants.SUBJ_DOC_PLANSTOBECITIZEN_INFOTYPECODE).Trim().ToUpper() == "1") //'Yes/No/Unknown
                            {
                                UpdateEventSummary(evtPerson.EventSummary, "{0}", "Wants to become citizen.");
                            }
                            break;
                        case Constants.WILL_EVENTTYPE: // will/probate
                            UpdateEventSummary(evtPerson.EventSummary, "Beneficiaries: {0}", GetDetailStringValue(docSubj, ContentDir.General1, 0, null));
                            UpdateEventSummary(evtPerson.EventSummary, "Other Information: {0}", GetDetailStringValue(docSubj, ContentDir.General2, 0, null));
                            break;
                    }
                }
            }
            else // not principle
            {
                // Non-principals get a summary line only on will events, and it is taken from the
                // General1 detail.
                if (evt.TargetTypeCode != null && evt.TargetTypeCode == Constants.WILL_EVENTTYPE)
                {
                    UpdateEventSummary(evtPerson.EventSummary, "Inheritance: {0}", GetDetailStringValue(docSubj, ContentDir.General1, 0, null));
                }
            }
        }
        # endregion Summary

        # region Helpers
        /// <summary>
        /// Compares the subject name to the name on the original document and decides whether to import it as an AKA name.
        /// </summary>
        /// <param name="nameSubject">PersonIndex.NAMEGIVEN</param>
        /// <param name="nameActual">AssertedPerson.GIVENNAME</param>
        public bool GivenNamesDiffer(string nameActual, string nameSubject)
        {
            // Returns true when the name from the document's name should be kept as an alias
            // because it differs from the indexed given name. An empty name on either side means
            // "no difference".
            if (string.IsNullOrEmpty(nameSubject) || string.IsNullOrEmpty(nameActual)) return false;
            // Both names are split into word tokens on spaces, common punctuation and quotes.
            // Empty entries are dropped, so a name made only of delimiters yields no tokens and
            // the method returns false.
            char[] delimiters = new char[] { ' ', ',', '.', ':', ';', '\t', '"', '\'' };
            var nameInPersonIndex = nameSubject.Split(delimiters, StringSplitOptions.RemoveEmptyEntries);
            var actualNames = nameActual.Split(delimiters, StringSplitOptions.RemoveEmptyEntries);
            if (actualNames.Length == 0 || nameInPersonIndex.Length == 0) return false;
            // namesFound counts the actual-name tokens that have no matching token in the subject
            // name, despite its name.
            int namesFound = 0;
            foreach (var aname in actualNames)
            {
                bool found = false;
                foreach (var pname in nameInPersonIndex)
                {
                    // A one-letter token is treated as an initial and matches any subject token
                    // that starts with it, ignoring case. For example, "J" matches "John". Longer
                    // tokens must match a whole token, ignoring case.
                    if (aname.Length == 1 && pname.ToLower().StartsWith(aname.ToLower()))
                    {
                        found = true;
                        break;
                    }
                    else if (string.Compare(aname, pname, ignoreCase: true) == 0)
                    {
                        found = true;
                        break;
                    }
                }
                if (!found)
                {
                    namesFound += 1;
                }
            }
            // numMatches is the number of actual tokens that did match something.
            int numMatches = actualNames.Length - namesFound;
            // When the actual name has fewer tokens, the names differ only if none of them
            // matched: "Bob" against "Robert James" is true, and "Robert" against the same is
            // false. When the counts are equal, any unmatched token makes them differ: "J Robert"
            // against "John Robert" is false, and "Jack Robert" against it is true. When the
            // actual name has more tokens, the result is always true.
            if (actualNames.Length < nameInPersonIndex.Length)
            {
                return numMatches == 0;
            }
            else if (actualNames.Length == nameInPersonIndex.Length)
            {
                return namesFound > 0;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Handles a person's active-status message. The person is enabled or disabled in every
        /// event's participant list, and each event's check box is then recomputed from how many of
        /// its participants remain checked.
        /// </summary>
        void PersonStatusChange(ExportPersonStatusMessage obj)
        {
            int nPeopleSelectedInEvent;
            foreach (TreeGridRecordVM eventNodeVM in Events)
            {
                foreach (TreeGridRecordVM Node in eventNodeVM.Children)
                {
                    if (Node.ExportTypeCode == 10) //'("Roles in Event")
                    {
                        // The count restarts for each participant group, so it reflects only that
                        // group's checked people.
                        nPeopleSelectedInEvent = 0;
                        foreach (TreeGridRecordVM PersonNodeVM in Node.Children)
                        {
                            if (PersonNodeVM.SubjectID == obj.SubjectID)
                            {
                                PersonNodeVM.ActivePerson = obj.IsActive;
                                PersonNodeVM.Selectable = obj.IsActive;
                                PersonNodeVM.IsChecked = PersonNodeVM.ActivePerson && PersonNodeVM.Selectable;
                            }
                            if (PersonNodeVM.IsChecked)
                            {
                                nPeopleSelectedInEvent += 1;
                            }
                        }
                        // An event stays checked only while at least one participant in this group
                        // is checked. If an event has several such groups, the last one scanned
                        // decides. Events with no such group keep their current state.
                        eventNodeVM.IsChecked = nPeopleSelectedInEvent > 0;
                    }
                }
            }
        }

        /// <summary>
        /// Create export model of event
        /// </summary>
        public DocumentEventModel LoadExportEvent(TreeGridRecordVM eventItem, CSyncExport cSyncExport)
        {
            // The event type is resolved from ItemType. A value defined in EFenvalixEventType is
            // used directly. A positive undefined value becomes UserDefined, and its raw number is
            // kept in UserDefinedEventType. Zero or less gives 0 in both fields. Shareable
            // requires eventItem.Model to be an EventGridModel with at least one principal.
            DocumentEventModel item = new DocumentEventModel()
            {
                EventTypeName = eventItem.Column1Text,
                EventTypeID = 0,
                FenvalixEventType = (EFenvalixEventType)(Enum.IsDefined(typeof(EFenvalixEventType), eventItem.ItemType) ? eventItem.ItemType : ((eventItem.ItemType > 0) ? (long)EFenvalixEventType.UserDefined : 0L)),
                UserDefinedEventType = ((eventItem.ItemType > 0) && !Enum.IsDefined(typeof(EFenvalixEventType), eventItem.ItemType)) ? eventItem.ItemType : 0,
                EventDate = "",
                EventAddr = "",
                EventLocation = "",
                EventDesc = "",
                EventCause = "",
                ToolTip = "",
                Include = eventItem.IsChecked,
                IncMedia = false,
                IncPersons = false,
                IncCause = false,
                EPrivate = false,
                Media = new List<MediaRecModel>(),
                EventPersons = new List<EventPersonModel>(),
                Shareable = ((EventGridModel)eventItem.Model).NumPrincipals > 0,
                EventSummary = new StringBuilder(),
                EventLocList = new List<string>(),
                EventLocTypes = new List<string> { }
            };
            // Each child node fills one part of the export event, chosen by ExportTypeCode. If two
            // children share a code, the later one overwrites the earlier value.
            foreach (TreeGridRecordVM item2 in eventItem.Children)
            {
                switch (item2.ExportTypeCode)
                {
                    case 101:
                        item.EventDate = item2.Column2Text ?? string.Empty;
                        break;
                    case 104:
                        item.EventDesc = item2.Column2Text ?? string.Empty;
                        break;
                    case 102:
                        item.EventLocation = item2.Column2Text ?? string.Empty;
                        break;
                    case 103:
                        item.EventAddr = item2.Column2Text ?? string.Empty;
                        break;
                    // Only checked participant nodes become EventPersons. IncPersons mirrors the
                    // group node's own check box, not whether any person was added.
                    case 10:
                        item.IncPersons = item2.IsChecked;
                        foreach (var item3 in item2.Children)
                        {
                            if (item3.IsChecked)
                            {
                                item.EventPersons.Add(LoadExportParticipant(item3, cSyncExport));
                                if (item.EventPersons.Count > 0)
                                {
                                    // This flag is set after LoadExportParticipant has built the
                                    // person. For Birth and Census events it overrides any Primary
                                    // value that the participant's own node set to false.
                                    if (item.FenvalixEventType == EFenvalixEventType.Birth || item.FenvalixEventType == EFenvalixEventType.Census)
                                        item.EventPersons[item.EventPersons.Count - 1].Primary = true;
                                }
                            }
                        }
                        break;
                    // IncMedia is reset and then becomes true as soon as one checked media child
                    // is added. The list therefore holds only checked media.
                    case 950:
                        item.IncMedia = false;
                        foreach (TreeGridRecordVM item3 in item2.Children)
                        {
                            if (item3.IsChecked)
                            {
                                item.IncMedia |= item3.IsChecked;
                                item.Media.Add(LoadExportMedia(item3));
                            }
                        }
                        break;
                    case 110:
                        // Only the exact text "T" marks the event as private. Anything else,
                        // including null, leaves it public.
                        item.EPrivate = item2.Column2Text == "T";
                        break;
                }
            }
            return item;
        }
        /// <summary>
        /// Builds a media record from a media node. Caption, description and file reference are
        /// taken only from checked child nodes. An unchecked child leaves its field at the model's
        /// default.
        /// </summary>
        private MediaRecModel LoadExportMedia(TreeGridRecordVM media)
        {
            MediaRecModel item = new MediaRecModel()
            {
                Include = media.IsChecked,
                FileName = media.Column1Text ?? string.Empty,
                FilePath = media.Column2Text ?? string.Empty
            };
            foreach (TreeGridRecordVM item2 in media.Children)
            {
                if (!item2.IsChecked)
                {
                    continue;
                }
                switch (item2.ExportTypeCode)
                {
                    case 961:
                        item.Caption = item2.Column2Text ?? string.Empty;
                        break;
                    case 962:
                        item.Description = item2.Column2Text ?? string.Empty;
                        break;
                    case 963:
                        item.FileRef = item2.Column2Text ?? string.Empty;
                        break;
                }
            }
            return item;
        }
        /// <summary>
        /// Scans cSyncExport.People for the given ID and returns that person's Sex. If several
        /// people match, the last one wins. If none match, the result is "".
        /// </summary>
        private string GetParticipantSex(long personID, CSyncExport cSyncExport)
        {
            string retVal = "";
            foreach (CPerson item in cSyncExport.People)
            {
                if (item.PersonID == personID)
                {
                    retVal = item.Sex;
                }
            }
            return retVal;
        }
        /// <summary>
        /// Builds an exported participant from a grid node. The node's Model must be an
        /// EventGridModel whose SourceObject is an AssertedTargetModelVM. If it is not, the `as`
        /// cast yields null and the next line throws.
        /// </summary>
        private EventPersonModel LoadExportParticipant(TreeGridRecordVM participant, CSyncExport cSyncExport)
        {
            var source = ((EventGridModel)participant.Model).SourceObject as AssertedTargetModelVM;
            // A missing sex on the source record is filled in from the sync export's people list.
            // This writes back into the shared source object, so later readers of that object also
            // see the filled value.
            if (string.IsNullOrEmpty(source.Sex)) source.Sex = GetParticipantSex(participant.SubjectID, cSyncExport);
            EventPersonModel item = new EventPersonModel
            {
                Include = participant.IsChecked,
                FenvalixPersonID = participant.SubjectID,
                ActivePerson = cSyncExport.IsActivePerson(participant.SubjectID),
                Role = participant.Column2Text ?? string.Empty,
                Given = source.GivenName,
                Surname = source.Surname,
                Prefix = source.Prefix,
                Suffix = source.Suffix,
                Sex = source.Sex,
                Age = source.AGE,
                SrcDetail = new SourceDetailModel()
                {
                    SourceDetail = "",
                    SourceDetailMedia = new List<MediaRecModel>(),
                    SourceDetailComment = "",
                    SourceDetailText = "",
                    FullCitation = ""
                }
            };
            // Unchecked property nodes are skipped entirely. Every Inc… flag set below can
            // therefore only become true here, and otherwise keeps the model's default.
            foreach (TreeGridRecordVM prop in participant.Children)
            {
                if (!prop.IsChecked)
                {
                    continue;
                }
                switch (prop.ExportTypeCode)
                {
                    case 210:
                        item.IncAltName = prop.IsChecked;
                        if (!prop.IsChecked)
                        {
                            break;
                        }
                        foreach (TreeGridRecordVM item2 in prop.Children)
                        {
                            if (!item2.IsChecked)
                            {
                                continue;
                            }
                            switch (item2.ExportTypeCode)
                            {
                                case 902:
                                    item.ActualGiven = item2.Column2Text ?? string.Empty;
                                    break;
                                case 901:
                                    item.ActualPrefix = item2.Column2Text ?? string.Empty;
                                    break;
                                case 904:
                                    item.ActualSuffix = item2.Column2Text ?? string.Empty;
                                    break;
                                case 903:
                                    item.ActualSurname = item2.Column2Text ?? string.Empty;
                                    break;
                                case 905:
                                    item.IncAKANote = item2.IsChecked;
                                    item.AKANote = item2.Column2Text ?? string.Empty;
                                    break;
                            }
                        }
                        break;
                    case 212:
                        item.IncRemarks = prop.IsChecked;
                        item.Remarks = prop.Column2Text ?? string.Empty;
                        break;
                    case 211:
                        // Primary comes from the node text "T". LoadExportEvent may still force it
                        // to true for Birth and Census events.
                        item.Primary = prop.Column2Text == "T";
                        break;
                    case 220:
                        if (prop.IsChecked)
                        {
                            item.SrcDetail.IncSrcDetail = true;
                            item.SrcDetail.SourceDetail = prop.Column2Text ?? string.Empty;
                        }
                        break;
                    case 221:
                        item.SrcDetail.IncSrcComment = prop.IsChecked;
                        item.SrcDetail.SourceDetailComment = prop.Column2Text ?? string.Empty;
                        break;
                    case 222:
                        item.IncFilingRef = prop.IsChecked;
                        item.FilingRef = prop.Column2Text ?? string.Empty;
                        break;
                    // The source-detail media list is replaced rather than appended to.
                    // IncSrcMedia becomes true only if at least one checked media child was added.
                    case 950:
                        item.SrcDetail.SourceDetailMedia = new List<MediaRecModel>();
                        if (prop.IsChecked)
                        {
                            foreach (TreeGridRecordVM item2 in prop.Children)
                            {
                                if (item2.IsChecked)
                                {
                                    item.SrcDetail.SourceDetailMedia.Add(LoadExportMedia(item2));
                                }
                            }
                            item.SrcDetail.IncSrcMedia = item.SrcDetail.SourceDetailMedia.Count > 0;
                        }
                        break;
                }
            }
            return item;
        }

        # region ReorderEvents
        /// <summary>
        /// Sorts the events by their current SequenceNo and renumbers them from 1 upward in that
        /// order.
        /// </summary>
        public void ReorderEvents()
        {
            // The sorted copy must be built with ToList before Events is cleared. A deferred query
            // over Events would enumerate the emptied collection and lose every event.
            List<TreeGridRecordVM> events = Events.OrderBy(o => (o).SequenceNo).ToList();
            long count = 1;
            Events.Clear();
            foreach (TreeGridRecordVM item in events)
            {
                // Events are renumbered 1..N in sorted order. isPersonType is false: these are
                // event rows, so the number is not carried down into their participant rows.
                SetSequenceNo(item, count, events.Count, false);
                Events.Add(item);
                count++;
            }
        }

        # endregion ReorderEvents

        # region EventDate Helpers
        /// <summary>
        /// Sets an event's date from document-wide info in three tiers: the event-date info type,
        /// then separate event day/month/year values, then the document's own day/month/year. Each
        /// later tier is tried only if the earlier ones produced no formatted text.
        /// </summary>
        private void ApplyCommonEventDate(AssertedTargetModelVM evt, bool forceAbt = false)
        {
            // The date, sort key and doc-date flag are reset first, so values from an earlier call
            // can't survive when every tier comes up empty.
            evt.TargetDATE = "";
            evt.TargetSORTDATE = 0;
            evt.DocDateForEvent = false;
            // Even when this raw value is non-empty, FormatDate may return empty text. In that
            // case the third tier below still runs, because it checks the formatted result.
            evt.TargetDATE = GetCommonStringForInfoType(Constants.DOC_EVENT_DATE_INFOTYPECODE).Trim(); //'Date( from Information table, "Event Date" or maybe some "Other Date"?
            int tmpSort;
            string storedFormat;
            if (!string.IsNullOrEmpty(evt.TargetDATE))
            {
                evt.TargetDATE = FormatDate(evt.TargetDATE, out tmpSort, out storedFormat);
                evt.TargetSORTDATE = tmpSort;
            }
            else
            {
                // The second tier builds the text as "day monthname year". The value read with the
                // event-year code fills the last slot, and the month number is turned into an
                // English month name.
                string nextDay = this.GetCommonStringForInfoType(Constants.DOC_EVENT_DAY_INFOTYPECODE);
                string nextMonth = this.GetCommonStringForInfoType(Constants.DOC_EVENT_YEAR_INFOTYPECODE);
                int nextMonthAlt = this.GetCommonIntForInfoType(Constants.DOC_EVENT_MONTH_INFOTYPECODE);
                // The pieces are joined with spaces and trimmed, so missing pieces only leave
                // inner spaces that DateField must accept.
                String tmp = String.Format("{0} {1} {2}", nextDay, ClzDateResources.GetMonthName(nextMonthAlt, EDateLanguage.dlEnglish), nextMonth).Trim();
                string storedFormat2;
                evt.TargetDATE = this.FormatDate(tmp, out tmpSort, out storedFormat2);
                // The sort key is overwritten only when it is positive. Otherwise it keeps the 0
                // set at the top.
                if (tmpSort > 0)
                {
                    evt.TargetSORTDATE = tmpSort;
                }
            }
            // The third tier falls back to the document's own date, and DocDateForEvent records
            // that the event date came from the document, not from event data.
            if (string.IsNullOrEmpty(evt.TargetDATE))
            {
                string d = this.GetCommonStringForInfoType(Constants.DOC_DAY_INFOTYPECODE);
                string m = this.GetCommonStringForInfoType(Constants.DOC_MONTH_INFOTYPECODE);
                string y = this.GetCommonStringForInfoType(Constants.DOC_YEAR_INFOTYPECODE);
                String tmp2 = String.Format("{0} {1} {2}", d, m, y).Trim();
                // The "about " prefix is added before formatting, so DateField parses it as a
                // qualifier. It is not added when no document date parts exist.
                if (forceAbt && !string.IsNullOrEmpty(tmp2)) tmp2 = $"about {tmp2}"; //arrival date only has doc's date
                string storedFormat3;
                tmp2 = this.FormatDate(tmp2, out tmpSort, out storedFormat3);
                evt.DocDateForEvent = !string.IsNullOrEmpty(tmp2);
                evt.TargetDATE = tmp2;
                if (tmpSort > 0)
                {
                    evt.TargetSORTDATE = tmpSort;
                }
            }
        }
        /// <summary>
        /// Runs raw text through DateField and returns its formatted text. DateField's SortDate
        /// becomes an int, and a non-numeric or empty SortDate gives 0. storedFormat passes
        /// DateField's StoredFormat through.
        /// </summary>
        private string FormatDate(string rawDate, out int sortDate, out string storedFormat)
        {
            DateField dateSup = new DateField(rawDate, _configService, _dialogService);
            int tmpSort;
            if (int.TryParse(dateSup.SortDate, out tmpSort))
            {
                sortDate = tmpSort;
            }
            else
            {
                sortDate = 0;
            }
            storedFormat = dateSup.StoredFormat;
            return dateSup.GetFormatedText();
        }
        /// <summary>
        /// Sets an event's date from the subject detail, then from the arrival date, then from the
        /// common document tiers. bChanged reports only whether the subject's event-date detail
        /// changed. It is false when anEvent is null.
        /// </summary>
        private void ApplyEventDate(AssertedTargetModelVM anEvent, DocumentSubjectModelVM docSubj, out bool bChanged, bool forceAbtDate = false)
        {
            bChanged = false;
            if (anEvent is null)
            {
                return;
            }
            string tmp = "";
            int tmpSort;
            tmp = this.GetEventDateDetail(docSubj, out tmpSort, out bChanged);
            if (string.IsNullOrEmpty(tmp))
            {
                // When the subject gives no date, the arrival date is formatted, and its sort key
                // replaces the one from the empty detail.
                tmp = this.GetArrivalDate(anEvent);
                string storedFmt;
                tmp = this.FormatDate(tmp, out tmpSort, out storedFmt);
            }
            // A date found here sets only TargetDATE and TargetSORTDATE. DocDateForEvent is left
            // untouched because ApplyCommonEventDate is skipped.
            if (!string.IsNullOrEmpty(tmp))
            {
                anEvent.TargetDATE = tmp;
                anEvent.TargetSORTDATE = tmpSort;
                return;
            }
            // forceAbtDate reaches only the last tier, where it prefixes the document date with
            // "about".
            this.ApplyCommonEventDate(anEvent, forceAbtDate);
        }
        /// <summary>
        /// Reads and formats the subject's event-date detail. It returns the display text, sets
        /// iPkDate to the sort key (0 when the text is unparsable), and sets bChanged to whether
        /// that detail changed.
        /// </summary>
        private string GetEventDateDetail(DocumentSubjectModelVM docSubj, out int iPkDate, out bool bChanged)
        {
            string tmp = "";
            // Without a content directory there is no detail field to read, so the result is
            // empty, with sort key 0 and no change reported.
            if (this.ContentDir is null)
            {
                bChanged = false;
                iPkDate = 0;
                return "";
            }
            // The change check reads the same EventDate field whose value is formatted below. It
            // is reported even when that value is empty and the caller goes on to fall back.
            bChanged = this.DetailValueChanged(docSubj, this.ContentDir.EventDate);
            tmp = this.GetDetailStringValue(docSubj, this.ContentDir.EventDate, Constants.DOC_EVENT_DATE_INFOTYPECODE).Trim();
            string unusedStoredFmt;
            tmp = this.FormatDate(tmp, out iPkDate, out unusedStoredFmt);
            return tmp; 
        }
        #endregion EventDate Helpers
        #endregion Helpers
    }
    #endregion EventService
}
