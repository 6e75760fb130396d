/*
 * Builds the tree-grid records that show one event. The event record gets its detail rows, then a
 * participants header with one subtree per person, then (for export) a privacy flag and a media
 * subtree. Each person subtree holds an alternate-name branch, notes, optional cause and age rows,
 * source details and, outside export, evidence rows. Document and subject data are cached in
 * _DocDataVM and _SubjDataVM, and every record takes its row id from GetNextRowID. In export mode
 * the event's EventSummary is filled before any participant is added, because
 * AddEventPersonDetails appends it to each person's notes. TestParentRecord and FindParentRecord
 * search the finished trees for a record's parent.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Dynamic;
using System.Linq;
using System.Text;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.AccessSupport;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using System.IO;

namespace Fenvalix.DataService
{
    public partial class EventService : IEventService
    {
        /// <summary>
        /// Build The Main Event Retrieval Heirarchy
        /// </summary>
        /// <param name="parentEGM"></param>
        /// <returns></returns>
        void ContinueBuildEventTree(TreeGridRecordVM egmVM)
        {
            // get cached data if available 
            if (_DocDataVM == null)
                _DocDataVM = _dataService.GetCurrentDocument();

            // The document and the subject are each fetched only while their field is null, so
            // later calls reuse the cached objects. Either one can still be null afterwards, which
            // is why FindDocSubject, FindSubjectDoc and AddSourceDetails check for null before
            // use.
            if(_SubjDataVM == null)
                _SubjDataVM = _dataService.GetCurrentSubject();

            // The event being shown is the source object of the record's EventGridModel. Every
            // detail row below reads its fields from this object.
            var tgEvent = ((EventGridModel)egmVM.Model).SourceObject as AssertedTargetModelVM;

            // One flag decides the shape of the whole tree. Export mode adds the name-part rows,
            // the event summaries and the media subtrees. It leaves out the remarks and evidence
            // rows that only the interactive view shows.
            bool forExport = egmVM.IsForExport;

            // Date is the only row that passes a tooltip, taken from the event's TIP field. Rows
            // 101 to 104 are added in both modes, editable and checked.
            egmVM.Children.Add(
                BuildDetailItem(egmVM, true, false, true, ETreeRecordType.Detail,
                    101, EInfoControlType.Text, 
                    "Date:", tgEvent.TargetDATE, tgEvent.TIP));

            egmVM.Children.Add(
                BuildDetailItem(egmVM, true, false, true, ETreeRecordType.Detail,
                    102, EInfoControlType.Text, 
                    "Place:", tgEvent.PLACESUMMARY, ""));

            egmVM.Children.Add(
                BuildDetailItem(egmVM, true, false, true, ETreeRecordType.Detail,
                    103, EInfoControlType.Text, 
                    "Place Detail/Note:", tgEvent.PLACEDETAIL, ""));

            egmVM.Children.Add(
                BuildDetailItem(egmVM, true, false, true, ETreeRecordType.Detail,
                    104, EInfoControlType.MultiLine, 
                    "Description:", tgEvent.DESCRIPTION, ""));

            // These evidence rows (remarks, rationale, informant, assessment and rating) appear
            // only in the non-export view.
            if (!forExport)
            {
                egmVM.Children.Add(
                    BuildDetailItem(egmVM, true, false, true, ETreeRecordType.Detail,
                        212, EInfoControlType.MultiLine, 
                        "Remarks:", tgEvent.REMARKS, ""));

                egmVM.Children.Add(
                    BuildDetailItem(egmVM, true, false, true, ETreeRecordType.Detail,
                        230, EInfoControlType.MultiLine,
                        "Rationale:", tgEvent.RATIONALE, ""));

                egmVM.Children.Add(
                    BuildDetailItem(egmVM, true, false, true, ETreeRecordType.Detail, 
                        233, EInfoControlType.Text, 
                        "Informant:", tgEvent.INFORMANT, ""));

                egmVM.Children.Add(
                    BuildDetailItem(egmVM, true, false, true, ETreeRecordType.Detail, 
                        232, EInfoControlType.MultiLine, 
                        "Evidence Assessment:", tgEvent.EVIDENCEASSESSMENT, ""));

                // A missing rating becomes the string "-1", so the rating-stars control always
                // gets a number as text.
                egmVM.Children.Add(
                    BuildDetailItem(egmVM, true, false, true, ETreeRecordType.Detail, 
                        231, EInfoControlType.RatingStars, 
                        "Confidence Rating:", 
                        (tgEvent.INFORATING ?? -1).ToString(), ""));
            }

            // The template and its group are fetched again on every call rather than cached. A
            // missing group code is passed as 0.
            _CurrentTemplate = _dataService.GetCurrentTemplate();
            _CurrentTemplateGroup = _dataService.GetTemplateGroup(
                _CurrentTemplate.TEMPLATEGROUPCODE ?? 0, 0);

            // The group class chooses between the census summary path and the generic summary path
            // in export mode.
            ETemplateGroupClass templateClass =
                (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;

            string participantsList = GetEventSubjectCount(tgEvent);

            // This participants row is added last on purpose. The block below treats the final
            // child of egmVM as the header that every participant subtree hangs from. It is not
            // editable, unlike the rows above it.
            egmVM.Children.Add(
                BuildDetailItem(egmVM, false, false, true, ETreeRecordType.Detail,
                    10, EInfoControlType.Text,
                    "Participants/Detail:", 
                    participantsList , ""));

            // add all participants
            if (egmVM.Children.Count > 0)
            {
                // First Get the Event Control Record
                // This should be the LAST record
                TreeGridRecordVM participantsHdr
                    = egmVM.Children[egmVM.Children.Count - 1];

                // fill out the participants list with each subject
                if (forExport)
                {
                    // The census path runs only when the event is the main event and the template
                    // group is a census group. Every other case uses the generic summary path
                    // below.
                    if (tgEvent.IsMainEvent && 
                        templateClass == ETemplateGroupClass.Census) // Census
                    {
                        // The summary is rebuilt from scratch on each call, so summaries from a
                        // previous build do not pile up.
                        tgEvent.EventSummary = new StringBuilder();
                        // Participants are visited in page order and then line order. This fixes
                        // the order in which their lines enter the summary, which can differ from
                        // the SEQUENCENO order used for the tree rows.
                        foreach (AssertedTargetModelVM itm in
                            tgEvent.SubGroups
                            .OrderBy(p => p.Page)
                            .ThenBy(p => p.Line))
                        {
                            // Participants with no matching document subject (SUBJECT1ID null maps
                            // to 0) are skipped. They add nothing to the summary, but they still
                            // get a tree row later.
                            DocumentSubjectModelVM docSubject = FindDocSubject(itm.SUBJECT1ID ?? 0);
                            if (docSubject != null)
                            {
                                // ContentDir is shared state that is replaced for each subject
                                // before the summary helpers run. They presumably read this
                                // per-person directory, so it must be built first.
                                ContentDir = new DocContentDir();
                                ContentDir.BuildContentDirectory(ESubjectType.Person,
                                    docSubject, _DocDataVM);

                                // A census template can still hold a non-census event type. In
                                // that case the person is summarised with the generic routine
                                // instead.
                                if ((tgEvent.TargetTypeCode ?? 0) ==
                                    Constants.CENSUS_EVENTTYPE)
                                {
                                    // An empty role gets a default before the census summary is
                                    // written. Early census templates get "Head of Household" and
                                    // all others get "Household Member". If there is no document,
                                    // "Household Member" is used.
                                    if (String.IsNullOrEmpty(itm.Role1))
                                    {
                                        if (_DocDataVM != null)
                                        {
                                            if (CensusHelpers.IsEarlyCensus(
                                                _DocDataVM.TEMPLATECODE ?? 0))
                                                itm.Role1 = "Head of Household";
                                            else
                                                itm.Role1 = "Household Member";
                                        }
                                        else
                                            itm.Role1 = "Household Member";
                                    }
                                    // This appends to the shared tgEvent.EventSummary, so the
                                    // final summary holds every matched participant in page and
                                    // line order.
                                    FillCensusSummary(docSubject,
                                        tgEvent.EventSummary, itm);
                                }
                                else
                                    FillNonCensusSummary(docSubject, tgEvent, itm);

                                // The birth-date token is updated for every matched participant in
                                // both branches, after that person's summary text is written.
                                UpdateBirthDateToken(tgEvent, itm);
                            }
                        }
                    }
                    else
                    {
                        // This is the generic export path. It uses the same page and line ordering
                        // and rebuilding of the summary as the census path, but without role
                        // defaulting.
                        tgEvent.EventSummary = new StringBuilder();
                        foreach (AssertedTargetModelVM itm in
                            tgEvent.SubGroups
                            .OrderBy(p => p.Page)
                            .ThenBy(p => p.Line))
                        {
                            // Grab document subject
                            DocumentSubjectModelVM docSubject = FindDocSubject(itm.SUBJECT1ID ?? 0);
                            if (docSubject != null)
                            {
                                ContentDir = new DocContentDir();
                                ContentDir.BuildContentDirectory(ESubjectType.Person,
                                    docSubject, _DocDataVM);

                                // Every matched person gets a generic summary here whatever the
                                // event type.
                                FillNonCensusSummary(docSubject, tgEvent, itm);
                                UpdateBirthDateToken(tgEvent, itm);
                            }
                        }
                    }
                }

                // fill out sequence enumeration and add in logically ordered sequence
                List<AssertedTargetModelVM> lqry
                    = tgEvent.SubGroups.OrderBy(o => o.SEQUENCENO).ToList();

                // Sequence numbers start at 1 and follow SEQUENCENO order. For three participants
                // with SEQUENCENO 5, 2 and 9, the rows come out in the order 2, 5, 9 and are
                // numbered 1, 2, 3 out of 3.
                long seqnum = 1;
                foreach (AssertedTargetModelVM ats in lqry)
                {
                    // This must run before SetSequenceNo, because the next line numbers whichever
                    // record is now the last child of the header, that is, the person just added.
                    AddEventPersonToParticipantsList(ats, participantsHdr, forExport, tgEvent);

                    // The total count lqry.Count is passed with each number, so each row knows
                    // both its position and how many rows there are.
                    SetSequenceNo(participantsHdr.Children[participantsHdr.Children.Count - 1],
                        seqnum, lqry.Count, true);
                    
                    seqnum++;
                }
            }

            // Export adds a "Private?" checkbox fixed to "F" and a media header listing the
            // document's attached media.
            if (forExport)
            {
                egmVM.Children.Add(
                    BuildDetailItem(egmVM, true, false, true, ETreeRecordType.Detail,
                        110, EInfoControlType.Checkbox, "Private?", "F", ""));

                // Both the count and the media loop read _DocDataVM directly, with no null check.
                string docMedia = String.Format(
                    "{0} item(s) is/are attached to the document.",
                    _DocDataVM.MediaLinks.Count);

                // With no links, the plural text is replaced, so the header reads "No items are
                // attached to the Information Record." rather than showing "0 item(s)".
                if (_DocDataVM.MediaLinks.Count == 0)
                    docMedia = "No items are attached to the Information Record.";


                // Create the Media Header item
                egmVM.Children.Add(
                    BuildDetailItem(egmVM,
                        false, true, true, ETreeRecordType.MediaHeader, 950,
                        EInfoControlType.Text, "Media:", docMedia, ""));

                if (egmVM.Children.Count > 0)
                {
                    // The media header was just appended, so it is the last child. Each media link
                    // becomes a subtree under it through BuildMediaTree.
                    TreeGridRecordVM mediaHeader
                        = egmVM.Children[egmVM.Children.Count - 1];

                    foreach (MediaLinkModelVM medItem in _DocDataVM.MediaLinks)
                    {
                        mediaHeader.Children.Add(BuildMediaTree(medItem, mediaHeader));
                    }
                }
            }
        }

        /// <summary>
        /// This wrapper exists so that the caller's loop can add the person and then number the
        /// last child of the header.
        /// </summary>
        void AddEventPersonToParticipantsList(AssertedTargetModelVM assertedSubject
            , TreeGridRecordVM particpantsHdr, bool forExport, AssertedTargetModelVM evtTarget)
        {
            particpantsHdr.Children.Add(
                BuildEventPersonTree(assertedSubject, particpantsHdr, forExport, evtTarget));
        }
        /// <summary>
        /// Build a Single Event Person Tree
        /// </summary>
        /// <param name="assertedSubject"></param>
        /// <param name="parentEGM"></param>
        /// <param name="categoryVM"></param>
        /// <returns></returns>
        TreeGridRecordVM BuildEventPersonTree(AssertedTargetModelVM assertedSubject,
            TreeGridRecordVM parentRecord, bool forExport, AssertedTargetModelVM evtTarget)
        {
            // The person's Key record shows the name in column 1 and the role in column 2, and
            // only the role is editable. A null SUBJECT1ID becomes -1 here, not the 0 used when
            // looking up subjects. Target, principal count, source type and level come from the
            // participants header.
            EventGridModel egm 
                = new EventGridModel(this, assertedSubject, parentRecord.RowID)
                {
                    RowID = GetNextRowID(),
                    TargetID = parentRecord.TargetID,
                    IsForExport = forExport,
                    Column1Text = assertedSubject.SubjectName,
                    Column2Text = assertedSubject.Role1,
                    Editable2 = true,
                    IsChecked = true ,
                    Selectable = true,
                    SequenceNo = assertedSubject.SEQUENCENO ?? 0,
                    NumPrincipals = parentRecord.NumPrincipals,
                    SubjectID = assertedSubject.SUBJECT1ID ?? -1,
                    RecType = ETreeRecordType.Key,
                    ExportTypeCode = 11,
                    Level = parentRecord.Level + 1,
                    SourceType = parentRecord.SourceType
                };

            // Only principal persons get a tooltip. The others keep whatever default
            // EventGridModel sets.
            if (assertedSubject.ISPRINCIPAL)
                egm.ToolTip = "This is a principal person";

            // The parent link and external data access are set before the details are built, so
            // the children hang from a fully wired record.
            TreeGridRecordVM egmRec = new TreeGridRecordVM(egm);
            egmRec.ParentRec = parentRecord;
            egmRec.ExternalDataAccess = _extDataAccess;

            // All of the person's child rows come from AddEventPersonDetails, so the returned
            // record is already complete.
            AddEventPersonDetails(assertedSubject, egmRec, forExport, evtTarget);

            return egmRec;
        }
        /// <summary>
        /// Treats both null and empty as no data. It is used to decide whether a name-part row
        /// starts out checked.
        /// </summary>
        bool HasData(string value)
        {
            return !String.IsNullOrEmpty(value);
        }

        /// <summary>
        /// This is a linear search of the cached document's subjects. It returns the first match by
        /// SUBJECTID, or null when there is no cached document or no match. The usual fallback id 0
        /// only matches a subject whose id is 0.
        /// </summary>
        DocumentSubjectModelVM FindDocSubject(long subjID)
        {
            if (_DocDataVM != null)
            {
                foreach (var itm in _DocDataVM.DocSubjects)
                {
                    if (itm.Subject.SUBJECTID == subjID)
                        return itm;
                }
            }
            return null;
        }

        /// <summary>
        /// This searches the cached subject's document lists in a fixed order: census, directories,
        /// civil, generic, communication, religious, land, news, business, historical, other, then
        /// images. The first DOCUMENTID match wins. It returns null when there is no cached subject
        /// or no match.
        /// </summary>
        SubjectDocDataModelVM FindSubjectDoc(long docID)
        {
            if (_SubjDataVM != null)
            {
                foreach (var itm in _SubjDataVM.CensusDocuments)
                {
                    if (itm.DOCUMENTID == docID)
                        return itm;
                }
                foreach (var itm in _SubjDataVM.Directories)
                {
                    if (itm.DOCUMENTID == docID)
                        return itm;
                }
                foreach (var itm in _SubjDataVM.CivilRecs)
                {
                    if (itm.DOCUMENTID == docID)
                        return itm;
                }
                foreach (var itm in _SubjDataVM.GenericRecs)
                {
                    if (itm.DOCUMENTID == docID)
                        return itm;
                }
                foreach (var itm in _SubjDataVM.CommunicationRecs)
                {
                    if (itm.DOCUMENTID == docID)
                        return itm;
                }
                foreach (var itm in _SubjDataVM.ReligiousRecs)
                {
                    if (itm.DOCUMENTID == docID)
                        return itm;
                }
                foreach (var itm in _SubjDataVM.LandRecords)
                {
                    if (itm.DOCUMENTID == docID)
                        return itm;
                }
                foreach (var itm in _SubjDataVM.NewsRecords)
                {
                    if (itm.DOCUMENTID == docID)
                        return itm;
                }
                foreach (var itm in _SubjDataVM.BusinessRecs)
                {
                    if (itm.DOCUMENTID == docID)
                        return itm;
                }
                foreach (var itm in _SubjDataVM.HistoricalRecs)
                {
                    if (itm.DOCUMENTID == docID)
                        return itm;
                }
                foreach (var itm in _SubjDataVM.OtherRecords)
                {
                    if (itm.DOCUMENTID == docID)
                        return itm;
                }
                foreach (var itm in _SubjDataVM.ImageDocuments)
                {
                    if (itm.DOCUMENTID == docID)
                        return itm;
                }
            }
            return null;
        }
        /// <summary>
        /// add data into event person tree
        /// </summary>
        /// <param name="assertedSubject"></param>
        /// <param name="parentEGM"></param>
        void AddEventPersonDetails(AssertedTargetModelVM assertedSubject,
            TreeGridRecordVM parentEGM, bool forExport, AssertedTargetModelVM evtTarget)
        {
            // Null ids become 0 for the lookups below, so a missing id simply finds nothing in
            // either cache.
            long subjectID = assertedSubject.SUBJECT1ID ?? 0;
            long documentID = assertedSubject.DOCUMENTID ?? 0;

            // Both lookups run, but the alternate names prefer the document-subject link. The
            // subject-document record is used only when the document has no matching subject.
            DocumentSubjectModelVM docSubjModel
                = FindDocSubject(subjectID);

            SubjectDocDataModelVM subjDocModel
                = FindSubjectDoc(documentID);

            // The alternate name parts start empty, so that if neither lookup succeeds, the
            // name-part rows carry empty values and start unchecked.
            string altNamePrefix = "";
            string altNameSuffix = "";
            string altGivenName = "";
            string altSurName = "";

            // The numbered name fields map to surname (1), given name (2), prefix (3) and suffix
            // (4), as read here and in the fallback branch.
            if (docSubjModel != null)
            {
                altNamePrefix = docSubjModel.SUBJDOCLINK.ACTUALNAME3;
                altNameSuffix = docSubjModel.SUBJDOCLINK.ACTUALNAME4;
                altSurName = docSubjModel.SUBJDOCLINK.ACTUALNAME1;
                altGivenName = docSubjModel.SUBJDOCLINK.ACTUALNAME2;
            }
            else if (subjDocModel != null)
            {
                altNamePrefix = subjDocModel.ACTUALNAME3;
                altNameSuffix = subjDocModel.ACTUALNAME4;
                altSurName = subjDocModel.ACTUALNAME1;
                altGivenName = subjDocModel.ACTUALNAME2;
            }

            // The alternate-name branch starts checked only when the recorded name differs from
            // the asserted one. Given names go through GivenNamesDiffer, and surnames are compared
            // ignoring case. "SMITH" against "Smith" therefore leaves it unchecked unless the
            // given names differ.
            bool isChecked =
                GivenNamesDiffer(altGivenName, assertedSubject.GivenName)
                    || (string.Compare(altSurName,
                        assertedSubject.Surname, true) != 0);

            // alternate name
            TreeGridRecordVM egmRec = new TreeGridRecordVM(
                new EventGridModel(this, ((EventGridModel)parentEGM.Model).SourceObject, parentEGM.RowID)
                {
                    // This record's SubjectID comes from ItemID, not SUBJECT1ID as on the person's
                    // Key record. Column 2 shows the asserted ActualName and cannot be edited.
                    RowID = GetNextRowID(),
                    IsForExport = forExport,
                    TargetID = parentEGM.TargetID,
                    SubjectID = assertedSubject.ItemID,
                    Column1Text = "Alternate Name (AKA)",
                    Column2Text = assertedSubject.ActualName,
                    Editable2 = false,
                    IsChecked = isChecked,
                    Selectable = true,
                    NumPrincipals = parentEGM.NumPrincipals,
                    RecType = ETreeRecordType.Person,
                    ExportTypeCode = 210,
                    Level = parentEGM.Level + 1,
                    SourceType = parentEGM.SourceType
                });
            egmRec.ParentRec = parentEGM;
            egmRec.ExternalDataAccess = _extDataAccess;

            // The four name-part rows are added only in export. Each is checked only when the
            // branch is checked and that part has text.
            if (forExport)
            {
                // add prefix title
                egmRec.Children.Add(
                    BuildDetailItem(egmRec, true, true,
                        isChecked && HasData(altNamePrefix),
                        ETreeRecordType.DetailChild, 901, EInfoControlType.Text,
                        "Alt. Prefix Title:", altNamePrefix, ""));

                // add given name
                egmRec.Children.Add(
                    BuildDetailItem(egmRec, true, true,
                        isChecked && HasData(altGivenName),
                        ETreeRecordType.DetailChild, 902, EInfoControlType.Text,
                        "Alt. Given Name:", altGivenName, ""));

                // add surname
                egmRec.Children.Add(
                    BuildDetailItem(egmRec, true, true,
                        isChecked && HasData(altSurName),
                        ETreeRecordType.DetailChild, 903, EInfoControlType.Text,
                        "Alt. Surname:", altSurName, ""));

                // add suffix title 
                egmRec.Children.Add(
                    BuildDetailItem(egmRec, true, true,
                        isChecked && HasData(altNameSuffix),
                        ETreeRecordType.DetailChild, 904, EInfoControlType.Text,
                        "Alt. Suffix Title:", altNameSuffix, ""));
            }

            // add note
            egmRec.Children.Add(
                BuildDetailItem(egmRec, true, true, false, ETreeRecordType.DetailChild,
                    905, EInfoControlType.Text, "AKA Note:", 
                    assertedSubject.AKANOTE, ""));

            // The alternate-name branch, with its note always as the last child, is always the
            // first child of the person record.
            parentEGM.Children.Add(egmRec);

            // The "Primary?" checkbox appears only when the event has principals, and it carries
            // "T" or "F" from ISPRINCIPAL.
            if (parentEGM.NumPrincipals > 0)
            {
                parentEGM.Children.Add(
                    BuildDetailItem(parentEGM, true, false, true, ETreeRecordType.DetailChild,
                        211, EInfoControlType.Checkbox, 
                        "Primary?", 
                        assertedSubject.ISPRINCIPAL ? "T" : "F", ""));
            }

            // The notes start from the participant's own remarks. In export, the event summary is
            // appended on a new line. With remarks "Widow" and summary "Lived at farm", the notes
            // become "Widow", a newline, then "Lived at farm". With no remarks, the notes are just
            // the summary.
            string evtNotes = assertedSubject.REMARKS;
            if (forExport)
            {
                // The summary used here is the whole event summary built before the participant
                // loop, so every participant of the event gets the same appended text.
                string summaryEvent = evtTarget.EventSummary.ToString().Trim();
                if (!string.IsNullOrEmpty(summaryEvent))
                {
                    if (!String.IsNullOrEmpty(evtNotes))
                        evtNotes += Environment.NewLine;
                    evtNotes += summaryEvent;
                }
            }
            parentEGM.Children.Add(
                BuildDetailItem(parentEGM, true, true, true, ETreeRecordType.DetailChild,
                    212, EInfoControlType.MultiLine, 
                    "Event Notes:", evtNotes, ""));

            // Only death and burial events get a cause row. A null event type becomes 0 and
            // matches neither.
            if ((evtTarget.TargetTypeCode ?? 0) ==
                Constants.DEATH_EVENTTYPE ||
                (evtTarget.TargetTypeCode ?? 0) ==
                Constants.BURIAL_EVENTTYPE)
            {
                // add cause
                parentEGM.Children.Add(
                    BuildDetailItem(parentEGM, true, true, true, ETreeRecordType.DetailChild,
                        213, EInfoControlType.Text,
                        "Cause of death:", assertedSubject.CAUSE, ""));
            }

            // if main event, add age
            if (evtTarget.IsMainEvent)
            {
                // Only the main event carries an age row, with the text cleaned by CleanAgeStr.
                parentEGM.Children.Add(
                    BuildDetailItem(parentEGM, true, true, true, ETreeRecordType.DetailChild,
                        214, EInfoControlType.Text,
                        "Age at event:",
                        CleanAgeStr(assertedSubject.AGE), ""));
            }

            // The source rows come after the notes, cause and age rows and before the non-export
            // evidence rows. This order decides where they appear under the person.
            AddSourceDetails(assertedSubject, parentEGM, forExport, evtTarget);

            // These person-level evidence rows mirror the event-level ones and, like those, appear
            // only outside export.
            if (!forExport)
            {
                parentEGM.Children.Add(
                    BuildDetailItem(parentEGM, true, false, true, ETreeRecordType.DetailChild,
                        230, EInfoControlType.MultiLine,
                        "Rationale:", assertedSubject.RATIONALE, ""));

                parentEGM.Children.Add(
                    BuildDetailItem(parentEGM, true, false, true, ETreeRecordType.DetailChild,
                        233, EInfoControlType.Text,
                        "Informant:", assertedSubject.INFORMANT, ""));

                parentEGM.Children.Add(
                    BuildDetailItem(parentEGM, true, false, true, ETreeRecordType.DetailChild,
                        232, EInfoControlType.MultiLine,
                        "Evidence Assessment:", assertedSubject.EVIDENCEASSESSMENT, ""));

                parentEGM.Children.Add(
                    BuildDetailItem(parentEGM, true, false, true, ETreeRecordType.DetailChild,
                        231, EInfoControlType.RatingStars,
                        "Confidence Rating:", 
                        (assertedSubject.INFORATING ?? -1).ToString(), ""));
            }
        }

        /// <summary>
        /// This adds the source detail, its comments, a filing reference and, in export, a media
        /// header with one subtree per document media link. The first parameter is the participant,
        /// not the event, and the last parameter is not read.
        /// </summary>
        private void AddSourceDetails(AssertedTargetModelVM eventTarget,
            TreeGridRecordVM parentEGM, bool forExport, AssertedTargetModelVM evtTarget)
        {
            // The participant's SOURCEDETAIL is the base text. A web link is added only under the
            // conditions below.
            string sourceDetail = eventTarget.SOURCEDETAIL;

            // Append URL if we have one

            if (!string.IsNullOrEmpty(sourceDetail)
                && !sourceDetail.ToLower().Contains("https:")
                && _configService.GetOptions().IncludeInfoRecURL
                && _DocDataVM != null)
            {
                // The URL is appended only when the detail has text, does not already contain
                // "https:" (in any case), the IncludeInfoRecURL option is on, and a document is
                // cached.
                string URL = _DocDataVM.URL;
                string accessDate = Fenvalix.Common.DateTimeUtils
                                        .DateStringFromLong(_DocDataVM.ACCESSDATE, true);

                // With detail "Register p.5", URL u and access date d, the result is "Register p.5
                // (u : accessed d)". Without an access date it is "Register p.5 (u)". Without a
                // URL the detail is left unchanged.
                if (!string.IsNullOrEmpty(URL) && !string.IsNullOrEmpty(accessDate))
                {
                    sourceDetail = $"{sourceDetail} ({URL} : accessed {accessDate})".Trim();
                }
                else if (!string.IsNullOrEmpty(URL))
                {
                    sourceDetail = $"{sourceDetail} ({URL})".Trim();
                }
            }

            // source detail
            parentEGM.Children.Add(
                BuildDetailItem(parentEGM, true, true, true, ETreeRecordType.SourceInfo,
                    220, EInfoControlType.MultiLine,
                    "Source Detail:", sourceDetail, ""));

            // source detail comments
            parentEGM.Children.Add(
                BuildDetailItem(parentEGM, true, true, true, ETreeRecordType.SourceInfo,
                    221, EInfoControlType.MultiLine, 
                    "Source Detail Comments:", eventTarget.SOURCEDETAILCOMMENTS, ""));

            // The filing reference stays empty when neither cache yields data, so the row is still
            // added but with an empty value.
            string clID = "";
            string sysID = "";
            string filingRef = "";
            SubjectDocDataModelVM subjDocVM = null;

            // A cached document wins. Its label holds the Info Rec. ID from DocumentID and, when
            // USERFILEID has text, a "Pers. File ID" part after a semicolon.
            if (_DocDataVM != null)
            {
                filingRef = _DocDataVM.DocumentID.ToString();
                sysID = _DocDataVM.USERFILEID;
                var ln = new StringBuilder();
                ln.Append($"Fenvalix Info Rec. ID: {filingRef}");
                if (!String.IsNullOrEmpty(sysID))
                    ln.Append($";  Pers. File ID: {sysID}");
                clID = ln.ToString();
            }
            else if (_SubjDataVM != null)
            {
                // With only a subject cached, the participant's document is looked up among the
                // subject's records. The label then uses the record's SUBJECTID and, when present,
                // ALTERNATEID.
                subjDocVM = FindSubjectDoc(eventTarget.DOCUMENTID ?? 0);
                if (subjDocVM != null)
                {
                    // A null SUBJECTID leaves filingRef empty, so the label ends right after
                    // "Subject ID: ".
                    if (subjDocVM.SUBJECTID.HasValue)
                        filingRef = subjDocVM.SUBJECTID.ToString();
                    sysID = subjDocVM.ALTERNATEID;
                    var ln = new StringBuilder();
                    ln.Append($"Fenvalix Subject ID: {filingRef}");
                    if (!String.IsNullOrEmpty(sysID))
                        ln.Append($";  Alternate ID: {sysID}");
                    clID = ln.ToString();
                }
            }

            // system source info id
            parentEGM.Children.Add(
                BuildDetailItem(parentEGM, true, true, true, ETreeRecordType.DetailChild,
                    222, EInfoControlType.Text,
                    "Source Detail Filing Ref:", clID, ""));

            // media
            if (forExport)
            {
                // This is the same media count text as the event-level header, but it says "the
                // document" when there are no links. It reads _DocDataVM directly.
                string docMedia = String.Format(
                    "{0} item(s) is/are attached to the document.",
                    _DocDataVM.MediaLinks.Count);

                if (_DocDataVM.MediaLinks.Count == 0)
                    docMedia = "No items are attached to the document.";

                parentEGM.Children.Add(
                    BuildDetailItem(parentEGM, false, true, true, ETreeRecordType.SourceMedia, 
                        950, EInfoControlType.Text, "Source Detail Media:", 
                        docMedia, ""));

                // The source media row was just appended, so it is the last child. Each media link
                // gets its own subtree beneath it.
                if (parentEGM.Children.Count > 0)
                {
                    TreeGridRecordVM mediaHeader
                        = parentEGM.Children[parentEGM.Children.Count - 1];

                    foreach (MediaLinkModelVM medItem in _DocDataVM.MediaLinks)
                    {
                        mediaHeader.Children.Add(BuildMediaTree(medItem, mediaHeader));
                    }
                }
            }
        }

        /// <summary>
        /// This builds one media record: file name in column 1, folder or URL prefix in column 2,
        /// and caption, description and filing-ref rows below it. The record is always marked for
        /// export and its source type is Media.
        /// </summary>
        TreeGridRecordVM BuildMediaTree(MediaLinkModelVM mediaItem, TreeGridRecordVM parentEGM)
        {
            string ttl , path ;

            // see if we can shorten the URLs
            if (mediaItem.Media.FILEPATH.ToLower().StartsWith("http") &&
                mediaItem.Media.FILEPATH.Length > 260)
            {
                // Only http paths longer than 260 characters are split at the last slash. Shorter
                // paths and non-http paths go through the Path helpers below.
                int lastIndex = mediaItem.Media.FILEPATH.LastIndexOf("/");
                // The split needs a slash after the first character and at least one character
                // after it. For a long ".../img/photo.jpg", the title is "photo.jpg" and the path
                // keeps everything up to and including the final slash.
                if (mediaItem.Media.FILEPATH.Length > lastIndex + 1 &&
                    lastIndex > 0)
                {
                    ttl = mediaItem.Media.FILEPATH.Substring(lastIndex + 1);
                    path = mediaItem.Media.FILEPATH.Substring(0, lastIndex + 1);
                }
                else
                {
                    // If there is no usable slash, the first 257 characters plus "..." are shown,
                    // 260 characters in all, under the title "Invalid path".
                    ttl = "Invalid path";
                    path = mediaItem.Media.FILEPATH.Substring(0, 257) + "...";
                }
            }
            else
            {
                // Path.GetFileName and GetDirectoryName split the path at its last directory
                // separator.
                ttl = Path.GetFileName(mediaItem.Media.FILEPATH);
                path = Path.GetDirectoryName(mediaItem.Media.FILEPATH);
            }

            // create media detail
            TreeGridRecordVM mediaVM
                = new TreeGridRecordVM(new EventGridModel(
                    this, mediaItem, parentEGM.RowID) 
                    {
                        Column1Text = ttl,
                        Column2Text = path,
                        SourceType = ETreeSourceType.Media,
                        IsForExport = true,
                        Editable2 = false,
                        RowID = GetNextRowID(),
                        MediaID = mediaItem.Media.MEDIAID,
                        ExportTypeCode = 960

                    });

            // Unlike BuildDetailItem, this record takes no level, target, subject or check state
            // from its parent. It copies only the parent's row id through the constructor.
            mediaVM.ParentRec = parentEGM; mediaVM.ExternalDataAccess = _extDataAccess;

            // create caption
            mediaVM.Children.Add(
                BuildDetailItem(mediaVM, true, true, true, ETreeRecordType.MediaDesc,
                    961, EInfoControlType.Text,
                    "Caption:", mediaItem.Media.TITLE, ""));

            // create media notes detail item
            mediaVM.Children.Add(
                BuildDetailItem(mediaVM, true, true, true, ETreeRecordType.MediaDesc,
                    962, EInfoControlType.MultiLine,
                    "Description:", mediaItem.MediaLink.DESCRIPTION, ""));

            //system media FILING REF detail
            mediaVM.Children.Add(
                BuildDetailItem(mediaVM, true, true, true, ETreeRecordType.MediaDesc,
                    963, EInfoControlType.Text,
                    "Filing Ref:", mediaItem.Media.FILINGREF, ""));

            return mediaVM;
        }


        /// <summary>
        /// Helper function to build an info line tree
        /// </summary>
        /// <param name="editable"></param>
        /// <param name="treeLine"></param>
        /// <param name="data1"></param>
        /// <param name="data2"></param>
        TreeGridRecordVM BuildDetailItem(TreeGridRecordVM parentEGM, bool editable2, bool selectable, bool chkd,
            ETreeRecordType treeRecordType, int exportTypeCode, EInfoControlType ctrlType,
            string col1, string col2, string tip = "")
        {
            // Every detail row copies the parent's source object and its context ids, flags,
            // sequence number and principal count. Its level is the parent's plus one, so the
            // callers only state what differs per row. Column 1 is never editable.
            TreeGridRecordVM v = new TreeGridRecordVM(
            new EventGridModel(this, ((EventGridModel)parentEGM.Model).SourceObject, parentEGM.RowID)
            {
                Column1Text = col1,
                Column2Text = col2,
                IsForExport = parentEGM.IsForExport,
                Editable1 = false,
                Editable2 = editable2,
                SourceType = parentEGM.SourceType,
                TargetID = parentEGM.TargetID,
                MediaID = parentEGM.MediaID,
                SubjectID = parentEGM.SubjectID,
                Title = parentEGM.Title,
                IsChecked = chkd ,
                RecType = treeRecordType,
                RowID = GetNextRowID() ,
                Level = parentEGM.Level + 1,
                ExportTypeCode = exportTypeCode ,
                ControlType = ctrlType,
                Selectable = selectable
                , ToolTip = tip,
                SequenceNo = parentEGM.SequenceNo,
                NumPrincipals = parentEGM.NumPrincipals
            });

            // The parent and data access are set before Validate runs, so validation sees a record
            // that is attached to the tree.
            v.ParentRec = parentEGM; v.ExternalDataAccess = _extDataAccess;

            // Validation runs on each detail row as it is created, before the caller adds it to a
            // parent.
            v.Validate();
            return v;
        }
        /// <summary>
        /// This is a depth-first search of parentRec's subtree that returns the record whose
        /// Children list directly holds childRec. It returns null when childRec is parentRec itself
        /// or is not found.
        /// </summary>
        TreeGridRecordVM TestParentRecord(TreeGridRecordVM childRec, 
            TreeGridRecordVM parentRec)
        {
            // A record is not its own parent. This keeps a top-level event from being reported as
            // the parent of itself.
            if (childRec == parentRec) return null;
            foreach (TreeGridRecordVM item in parentRec.Children)
            {
                if (childRec == item)
                    return parentRec;

                // Only non-empty branches are searched further. The first match found in child
                // order ends the search.
                if (item.Children.Count > 0)
                {
                    TreeGridRecordVM res = TestParentRecord(childRec, item);
                    if (res != null)
                        return res;
                }
            }
            return null;
        }
        /// <summary>
        /// Get parent record of record being checked
        /// </summary>
        /// <param name="childRec"></param>
        /// <returns></returns>
        TreeGridRecordVM FindParentRecord(TreeGridRecordVM childRec,
            out TreeGridRecordVM eventRec)
        {
            // This walks every top-level event record in Events. It returns the direct parent of
            // childRec and, through eventRec, the event that contains it. Both are null when no
            // event holds the record.
            TreeGridRecordVM respar = null;
            eventRec = null;
            foreach (TreeGridRecordVM item in Events)
            {
                respar = TestParentRecord(childRec, item);
                if (respar != null)
                {
                    // The search stops at the first event whose tree holds the record, so only one
                    // event is reported even if a record appeared in several trees.
                    eventRec = item;
                    break;
                }
            }
            return respar;
        }
    }
}
