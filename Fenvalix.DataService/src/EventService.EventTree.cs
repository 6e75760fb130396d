/*
 * Builds and edits the tree of grid rows that shows a document's or subject's asserted events,
 * their participants and details, and writes edits made in the grid back to the underlying target
 * models. BuildEntireEventsTree clears the old tree and creates one level-1 row per event through
 * BuildEventTree, which fills in the subject title and hands the row to ContinueBuildEventTree
 * once a type code is known. Row IDs come from the shared _RowID counter, so GetNextRowID and
 * ResetRowID must bracket a build. UpdateATMvalue routes each edited cell by tree level and export
 * column type, and the Find helpers walk Events to locate rows. Separate helpers build text
 * summaries of count fields and replace birth-date placeholders in event summaries.
 */
using Fenvalix.Common;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using EVENTTYPELOOKUP = Fenvalix.Models.EVENTTYPELOOKUP;
using ROLELOOKUP = Fenvalix.DataAccess.ROLELOOKUP;

namespace Fenvalix.DataService
{
    public partial class EventService : IEventService
    {
        #region Private and Not Implemented Methods

        /// <summary>
        /// Depth-first search for a column whose FieldName matches fieldName, ignoring case. It
        /// returns the first match, or null if none is found. The page argument is only passed down
        /// the recursion and does not affect the result.
        /// </summary>
        private FenvalixTemplateColumnVM FindColumn(String fieldName, int page, FenvalixTemplateHeaderBandVM band)
        {
            foreach (FenvalixTemplateColumnVM tc in band.ChildColumns)
            {
                if (String.Compare(fieldName, tc.FieldName, true) == 0)
                {
                    return tc;
                }
            }
            // Child bands are searched only after no direct column matched, so a shallower column
            // wins over a deeper one with the same name.
            foreach (FenvalixTemplateHeaderBandVM tb in band.ChildBands)
            {
                FenvalixTemplateColumnVM tcc = this.FindColumn(fieldName, page, tb);
                if (tcc != null)
                {
                    return tcc;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the non-blank header texts of the bands above the column named after
        /// infoDescCode on the given page, in the reverse of the order GetHeaderParents yields
        /// them. The list is empty when the template has no band headers, when the page index is
        /// out of range, or when no column matches.
        /// </summary>
        private List<string> GetBandLabels(long infoDescCode, int page)
        {
            List<string> lblList = new List<string>();
            BandHeaderBlockVM bandBlk = this._dataService.GetCurrentTemplate().BANDHEADERS;
            if (bandBlk == null)
                return lblList;

            FenvalixTemplateColumnVM found = null;
            // Columns are matched on the code's decimal text, so code 1234 looks for a column
            // whose field name is "1234".
            string lookFor = infoDescCode.ToString();
            GridBandedPageVM pageBands = null;
            // Guards the page index: with two banded pages, page 2 leaves pageBands null and the
            // method returns an empty list.
            if (bandBlk.BandedPages.Count > page)
                pageBands = bandBlk.BandedPages[page];
            if (pageBands == null)
                return lblList;
            foreach (FenvalixTemplateHeaderBandVM fenvalixBand in pageBands.PageBands)
            {
                found = FindColumn(lookFor, page, fenvalixBand);
                if (found != null)
                    break;
            }
            if (found == null)
                return lblList;
            List<FenvalixTemplateHeaderBandVM> headerBands;
            // If GetHeaderParents returns false, headerBands is not read and the method returns an
            // empty list.
            if (this._dataService.GetHeaderParents(page, found, out headerBands))
            {
                foreach (FenvalixTemplateHeaderBandVM hdr in headerBands)
                {
                    // Trim is called before the emptiness test, so HeaderText must not be null.
                    // Blank headers are skipped, and kept headers are added untrimmed.
                    if (!String.IsNullOrEmpty(hdr.HeaderText.Trim()))
                        lblList.Add(hdr.HeaderText);
                }
            }
            // Reversal: parents yielded as [A, B, C] come back as [C, B, A]. GetFieldLabel prints
            // index 0 last and with the deepest indent.
            List<string> newLblList = new List<string>();
            for (int ii = lblList.Count; ii > 0; ii--)
            {
                newLblList.Add(lblList[ii - 1]);
            }
            return newLblList;
        }

        /// <summary>
        /// Finds the field with infoDescCode in the first page of the current details layout that
        /// holds it and returns its HEADERLABEL. Before that, it appends to sumBdlr a line for each
        /// band header that differs from the previous field's stack. prevStackedLabels carries that
        /// stack between calls. newLine ends true only when a level-0 header line was written.
        /// Returns "" when there is no layout or the field is not found, and then leaves
        /// prevStackedLabels untouched.
        /// </summary>
        private string GetFieldLabel(System.Text.StringBuilder sumBdlr, long infoDescCode, ref List<string> prevStackedLabels, out bool newLine)
        {
            FieldPagesSetModelVM comboFPSrec = this._dataService.GetCurrentDetailsLayout();
            newLine = false;
            if (comboFPSrec != null)
            {
                foreach (FieldSetModelVM fsVM in comboFPSrec.Pages)
                {
                    int fsPage = fsVM.Page;
                    foreach (FieldModelVM fldVM in fsVM.Fields)
                    {
                        if (fldVM.INFODESCCODE == infoDescCode)
                        {
                            List<string> fldLblList = this.GetBandLabels(infoDescCode, fsPage);
                            // Only the first three band levels are printed. Any deeper labels are
                            // still stored in prevStackedLabels.
                            int cntCurrBandLabels = fldLblList.Count;
                            if (cntCurrBandLabels > 0)
                            {
                                if (cntCurrBandLabels > 1)
                                {
                                    if (cntCurrBandLabels > 2)
                                    {
                                        // If the previous stack is shorter, every level is
                                        // rewritten. Otherwise the previous count is at least the
                                        // current one, so indexing [2] is in range. The comparison
                                        // is case-sensitive.
                                        if (prevStackedLabels.Count < cntCurrBandLabels || String.Compare(prevStackedLabels[2], fldLblList[2], false) != 0)
                                        {
                                            sumBdlr.Append(Environment.NewLine);
                                            sumBdlr.Append(fldLblList[2] + ":  ");
                                        }
                                    }
                                    // Example: previous [X, Y, Z] and current [X, Q, Z]. Level 2
                                    // matches, so nothing is written for it. Level 1 differs, so a
                                    // new line, a five-space indent and "Q:  " are written before
                                    // level 0 is compared.
                                    if (prevStackedLabels.Count < cntCurrBandLabels || String.Compare(prevStackedLabels[1], fldLblList[1], false) != 0)
                                    {
                                        sumBdlr.Append(Environment.NewLine);
                                        if (cntCurrBandLabels > 2)
                                            sumBdlr.Append("     ");
                                        sumBdlr.Append(fldLblList[1] + ":  ");
                                    }
                                }
                                // The level-0 line is indented five spaces per extra level: none
                                // for one label, five for two, ten for three. It ends with five
                                // spaces instead of two.
                                if (prevStackedLabels.Count < cntCurrBandLabels || String.Compare(prevStackedLabels[0], fldLblList[0], false) != 0)
                                {
                                    sumBdlr.Append(Environment.NewLine);
                                    if (cntCurrBandLabels > 1)
                                    {
                                        sumBdlr.Append("     ");
                                        if (cntCurrBandLabels > 2)
                                            sumBdlr.Append("     ");
                                    }
                                    sumBdlr.Append(fldLblList[0] + ":     ");
                                    // Reports to GetCountFieldSummary that a fresh header line was
                                    // started, so no ",  " separator is placed before the next
                                    // value.
                                    newLine = true;
                                }
                            }
                            // The stack is replaced even when nothing was written or the list is
                            // empty. A field without band labels therefore empties the stack, and
                            // the next labelled field rewrites all of its header lines because 0
                            // is less than its count.
                            prevStackedLabels.Clear();
                            for (int ii = 0; ii < fldLblList.Count; ii++)
                            {
                                prevStackedLabels.Add(fldLblList[ii]);
                            }
                            return fldVM.HEADERLABEL;
                        }
                    }
                }
            }
            return "";
        }

        /// <summary>
        /// Builds a text summary of count values from the subject's detail records, for example
        /// "Label: 3,  Other: 5", with band header lines inserted by GetFieldLabel. Records whose
        /// value is empty or exactly "0" are skipped.
        /// </summary>
        private string GetCountFieldSummary(DocumentSubjectModelVM docSubj)
        {
            System.Text.StringBuilder flSumBdlr = new System.Text.StringBuilder();
            // Starts true so that the first value gets no leading separator. After that, each
            // GetFieldLabel call overwrites it through the out parameter.
            bool firstFldValue = true;
            // Shared across all records so that consecutive fields under the same bands do not
            // repeat their header lines.
            List<string> prevStackedLabels = new List<string>();
            foreach (DOCUMENTDETAILSCONTENTVM detail in docSubj.DetailContentRecs)
            {
                string fldLabel = "";
                string fldValue = "";

                long infoTypeCode = detail.INFOTYPECODE;
                // Only records carrying one of these four info type codes contribute. All others
                // leave fldLabel empty and are skipped.
                if (infoTypeCode == 50922524713749898L ||
                    infoTypeCode == 50922524713751600L ||
                    infoTypeCode == 118816749103843301L ||
                    infoTypeCode == 118816837069078986L
                    )
                {
                    // Child-type records take their text from VALUESTRING and all others from
                    // VALUE. A null field leaves the value empty, so the record is skipped.
                    if (detail.VALUETYPE == EInfoValueType.ChildType)
                    {
                        if (detail.VALUESTRING != null)
                            fldValue = detail.VALUESTRING;
                    }
                    else
                    {
                        if (detail.VALUE != null)
                            fldValue = detail.VALUE;
                    }
                    // Only the exact text "0" is excluded. "00" or " 0" still produce a label.
                    if (!String.IsNullOrEmpty(fldValue) && String.Compare(fldValue, "0") != 0)
                    {
                        // GetFieldLabel may write header lines into flSumBdlr before this record's
                        // "label: value" is appended below.
                        fldLabel = this.GetFieldLabel(flSumBdlr, detail.INFODESCCODE, ref prevStackedLabels, out firstFldValue);
                    }
                }
                // An empty label also occurs when the field is missing from the layout or its
                // HEADERLABEL is empty, and the value is then dropped.
                if (!String.IsNullOrEmpty(fldLabel))
                {
                    if (!firstFldValue)
                        flSumBdlr.Append(",  ");

                    string flSum = String.Format("{0}: {1}", fldLabel, fldValue);
                    flSumBdlr.Append(flSum);
                    // Trace: the first value gives "A: 2". A second value under the same bands
                    // gives "A: 2,  B: 4". A value whose level-0 band changes starts a new
                    // indented line with no comma before it.
                    firstFldValue = false;
                }
            }
            return flSumBdlr.ToString();
        }

        /// <summary>
        /// Builds the placeholder used in event summaries: person ID 42 gives ":BIRTHDATE42:".
        /// Returns "" when no ID is present.
        /// </summary>
        private string BirthDateToken(long? personID)
        {
            if (personID.HasValue)
                return String.Format(":BIRTHDATE{0}:", personID.ToString());
            else
                return "";
        }

        /// <summary>
        /// Replaces eventPerson's birth-date placeholder in eventTarget.EventSummary with the
        /// TargetDATE of a birth event in which that person is a principal participant. Any
        /// placeholder still left is replaced with "N/A". It reads _DocDataVM.Events and needs
        /// EventSummary to be non-null. With no person ID it returns at once.
        /// </summary>
        private void UpdateBirthDateToken(AssertedTargetModelVM eventTarget, AssertedTargetModelVM eventPerson)
        {
            string bdDate = "N/A";
            string token = BirthDateToken(eventPerson.SUBJECT1ID);
            if (String.IsNullOrEmpty(token))
                return;
            foreach (AssertedTargetModelVM vmEvent in _DocDataVM.Events)
            {
                if (vmEvent.TargetTypeCode == Constants.BIRTH_EVENTTYPE)
                {
                    foreach (AssertedTargetModelVM sub in vmEvent.SubGroups)
                    {
                        // Only principal sub-groups match. Once a matching birth event replaces
                        // the token, later matches find nothing left to replace, so the first in
                        // event order wins.
                        if (sub.SUBJECT1ID == eventPerson.SUBJECT1ID)
                        {
                            if (sub.ISPRINCIPAL)
                            {
                                bdDate = vmEvent.TargetDATE;
                                eventTarget.EventSummary = eventTarget.EventSummary.Replace(token, bdDate);
                            }
                        }
                    }
                }
            }
            // Reached after the loop whether or not a date was found, so a person without a
            // principal birth event shows "N/A".
            eventTarget.EventSummary = eventTarget.EventSummary.Replace(token, "N/A");
        }

        /// <summary>
        /// Pre-increments, so the first ID after ResetRowID is 1. IDs stay unique while the counter
        /// is not reset during a build, and GetTreeGridRecord relies on that.
        /// </summary>
        private int GetNextRowID()
        {
            ++this._RowID;
            return this._RowID;
        }

        /// <summary>
        /// Restarts numbering so the next GetNextRowID returns 1.
        /// </summary>
        private void ResetRowID()
        {
            this._RowID = 0;
        }

        /// <summary>
        /// Returns the row directly holding the row with egm's Guid, searching parentRec's subtree
        /// depth-first. If egm is parentRec's own model, compared by reference, it returns
        /// parentRec itself. Returns null when egm is not in the subtree. Every child's Model is
        /// cast to EventGridModel.
        /// </summary>
        private TreeGridRecordVM TestWrappingRecord(EventGridModel egm, TreeGridRecordVM parentRec)
        {
            if (egm == parentRec.Model)
            {
                return parentRec;
            }

            foreach (TreeGridRecordVM childRec in parentRec.Children)
            {
                if (((EventGridModel)childRec.Model).Guid == egm.Guid)
                {
                    return parentRec;
                }
                // Only descends into children that have rows of their own. A match deeper down
                // returns that inner parent, not parentRec.
                if (childRec.Children.Count > 0)
                {
                    TreeGridRecordVM gcRec = this.TestWrappingRecord(egm, childRec);
                    if (gcRec != null)
                        return gcRec;
                }
            }
            return null;
        }

        /// <summary>
        /// Searches each top-level event in Events for egm. It returns the row that directly holds
        /// egm, or egm's own row if it is an event, and sets eventRec to the top-level event
        /// containing it. Example: for a participant directly under event E, both the result and
        /// eventRec are E. When nothing matches, both are null.
        /// </summary>
        private TreeGridRecordVM FindWrappingRecord(EventGridModel egm, out TreeGridRecordVM eventRec)
        {
            TreeGridRecordVM recWrapper = null;
            eventRec = null;
            foreach (TreeGridRecordVM parentRec in this.Events)
            {
                recWrapper = this.TestWrappingRecord(egm, parentRec);
                if (recWrapper != null)
                {
                    eventRec = parentRec;
                    break;
                }
            }
            return recWrapper;
        }

        /// <summary>
        /// Only top-level rows in Events are compared by Guid, so nested participant or detail rows
        /// are not found and give null.
        /// </summary>
        private TreeGridRecordVM FindWrappedRecord(EventGridModel egm)
        {
            foreach (TreeGridRecordVM parentRec in this.Events)
            {
                if (((EventGridModel)parentRec.Model).Guid == egm.Guid)
                {
                    return parentRec;
                }
            }
            return null;
        }

        /// <summary>
        /// Sets the type code and title on atm and recursively on every sub-group beneath it.
        /// </summary>
        private void UpdateTargetCodes(AssertedTargetModelVM atm, long? tCode, string tTitle)
        {
            atm.TargetTypeCode = tCode;
            atm.TargetTitle = tTitle;
            foreach (AssertedTargetModelVM subAtm in atm.SubGroups)
                this.UpdateTargetCodes(subAtm, tCode, tTitle);
        }

        /// <summary>
        /// Only ATM-sourced rows carry a sequence number here. Other source types are ignored.
        /// </summary>
        public void UpdateATMSequence(EventGridModel egm, long seqNo)
        {
            if (egm.SourceType == ETreeSourceType.ATM)
            {
                ((AssertedTargetModelVM)egm.SourceObject).SEQUENCENO = seqNo;
            }
        }

        /// <summary>
        /// Writes a grid edit back to the row's AssertedTargetModelVM, choosing the target field by
        /// tree level and by column or ExportTypeCode. Unhandled combinations are ignored.
        /// SubjectBeh rows are accepted but change nothing.
        /// </summary>
        public void UpdateATMvalue(EventGridModel egm, string value, int column)
        {
            if (egm.SourceType == ETreeSourceType.ATM)
            {
                // While _loadingTree is set or _eventATMsEditable is false, incoming values are
                // dropped and no source field changes.
                if (this._loadingTree || !this._eventATMsEditable)
                    return;
                switch (egm.Level)
                {
                    case 1: // column 1 isEvent (unless user added type)
                        // At level 1, column 1 holds the event type text and column 2 the subject
                        // title.
                        if (column == 1)
                        {
                            // If no code comes back for the text and the current type record has
                            // ID ≤ 0, that record is renamed in place. Otherwise a stored type is
                            // looked up.
                            long? eventTypeCode = this.GetEventTypeCode(value);
                            if (((AssertedTargetModelVM)egm.SourceObject).eventTypeRec != null && ((AssertedTargetModelVM)egm.SourceObject).eventTypeRec.ID <= 0 &&
                                !eventTypeCode.HasValue)
                            {
                                {
                                    //update the user typed event type record
                                    ((AssertedTargetModelVM)egm.SourceObject).TargetTypeName = value;
                                    ((AssertedTargetModelVM)egm.SourceObject).eventTypeRec.EVENTTYPENAME = value;
                                }
                            }
                            else
                            {
                                // A missing code is looked up as 0 here. When that lookup fails,
                                // the 99 fallback below is used.
                                EVENTTYPELOOKUP evtTypeRec = this._dataService.GetEventType(eventTypeCode.GetValueOrDefault());
                                if (evtTypeRec != null)
                                {
                                    //All types defined or inserted usring the datainit process, including USERDEFINED types will be found and IDs will be properly updated
                                    egm.NumPrincipals = evtTypeRec.NUMPRINCIPALS;
                                    ((AssertedTargetModelVM)egm.SourceObject).eventTypeRec = evtTypeRec;
                                    ((AssertedTargetModelVM)egm.SourceObject).TargetTypeCode = evtTypeRec.EVENTTYPECODE;
                                    ((AssertedTargetModelVM)egm.SourceObject).TargetTypeName = value;
                                    // Type records with ID ≤ 0 are marked user-defined and take
                                    // the typed name.
                                    if (evtTypeRec.ID <= 0)
                                    {
                                        evtTypeRec.USERDEFINED = true;
                                        evtTypeRec.EVENTTYPENAME = value;
                                    }
                                }
                                else
                                {
                                    // Unknown types fall back to a principal count of 99, and the
                                    // event's type code and record stay as they were.
                                    egm.NumPrincipals = 99;
                                }
                            }

                            //Cascade the type to its children for REPLACE function
                            foreach (AssertedTargetModelVM stm in ((AssertedTargetModelVM)egm.SourceObject).SubGroups)
                                this.UpdateTargetCodes(stm, ((AssertedTargetModelVM)egm.SourceObject).TargetTypeCode, ((AssertedTargetModelVM)egm.SourceObject).TargetTitle);
                            // The tree under the event is built only when it has no child rows yet
                            // and now has a type code. Existing children are not rebuilt. For a
                            // level-1 row, FindWrappingRecord returns the event's own row. The
                            // cascade above passed the title as it was before this edit, because
                            // TargetTitle takes the typed value only after this block.
                            if (egm.Children.Count == 0)
                            {
                                if (((AssertedTargetModelVM)egm.SourceObject).TargetTypeCode.HasValue)
                                {
                                    TreeGridRecordVM evtRec;
                                    this.ContinueBuildEventTree(this.FindWrappingRecord(egm, out evtRec));
                                }
                            }
                            ((AssertedTargetModelVM)egm.SourceObject).TargetTitle = value;
                        }
                        else if (column == 2 && !this._eventNameAutoGenerated)
                        {
                            // Ignored while _eventNameAutoGenerated is set. An empty value unlocks
                            // the title so PrepareSubjectTitle may regenerate it. A different
                            // non-empty value replaces and locks it, and an unchanged value does
                            // nothing.
                            if (String.IsNullOrEmpty(value))
                            {
                                ((AssertedTargetModelVM)egm.SourceObject).TargetSubjectTitle = value ?? string.Empty;
                                ((AssertedTargetModelVM)egm.SourceObject).TargetTitleLocked = false;
                            }
                            else if (String.Compare(value, ((AssertedTargetModelVM)egm.SourceObject).TargetSubjectTitle) != 0)
                            {
                                ((AssertedTargetModelVM)egm.SourceObject).TargetSubjectTitle = value;
                                ((AssertedTargetModelVM)egm.SourceObject).TargetTitleLocked = !String.IsNullOrEmpty(value);
                            }
                        }
                        break;
                    // Level 2 holds the event's detail fields, chosen by export column type.
                    // Unlisted types are ignored.
                    case 2:
                        switch (egm.ExportTypeCode)
                        {
                            case (int)ExportColumnTypes.DetailDate:
                                ((AssertedTargetModelVM)egm.SourceObject).TargetDATE = value;
                                break;
                            case (int)ExportColumnTypes.DetailPlaceSummary:
                                ((AssertedTargetModelVM)egm.SourceObject).PLACESUMMARY = value;
                                break;
                            case (int)ExportColumnTypes.DetailPlaceDetail:
                                ((AssertedTargetModelVM)egm.SourceObject).PLACEDETAIL = value;
                                break;
                            case (int)ExportColumnTypes.DetailDescription:
                                ((AssertedTargetModelVM)egm.SourceObject).DESCRIPTION = value;
                                break;
                            case (int)ExportColumnTypes.DetailRemarks:
                                ((AssertedTargetModelVM)egm.SourceObject).REMARKS = value;
                                break;
                            case (int)ExportColumnTypes.DetailRationale:
                                ((AssertedTargetModelVM)egm.SourceObject).RATIONALE = value;
                                break;
                            case (int)ExportColumnTypes.DetailInformant:
                                ((AssertedTargetModelVM)egm.SourceObject).INFORMANT = value;
                                break;
                            case (int)ExportColumnTypes.DetailInfoRating:
                                // Empty or non-numeric text stores 0: "abc" gives 0 and "7" gives
                                // 7.
                                long infoRating = 0;
                                long tmpInfo;
                                if (!String.IsNullOrEmpty(value) && Int64.TryParse(value, out tmpInfo))
                                    infoRating = tmpInfo;
                                ((AssertedTargetModelVM)egm.SourceObject).INFORATING = infoRating;
                                break;
                            case (int)ExportColumnTypes.DetailEvidenceAssessment:
                                ((AssertedTargetModelVM)egm.SourceObject).EVIDENCEASSESSMENT = value;
                                break;
                            default:
                                break;
                        }
                        break;
                    case 3: //Can change either principal or nonprincipal participants
                        // Only the role column is editable at this level. Clearing it sets
                        // ROLE1CODE to 0. Changed text sets ROLE1CODE to -1 and then looks for a
                        // matching role.
                        if (column == 2 && egm.ExportTypeCode == (int)ExportColumnTypes.SubjectRole)
                        {
                            if (String.IsNullOrEmpty(value))
                            {
                                ((AssertedTargetModelVM)egm.SourceObject).Role1 = value;
                                ((AssertedTargetModelVM)egm.SourceObject).ROLE1CODE = 0;
                            }
                            else if (string.Compare(((AssertedTargetModelVM)egm.SourceObject).Role1, value) != 0)
                            {
                                ((AssertedTargetModelVM)egm.SourceObject).ROLE1CODE = -1;
                                ((AssertedTargetModelVM)egm.SourceObject).Role1 = value;
                                // Looked up by description under the fixed code 600. A match
                                // replaces the -1, and no match leaves it.
                                ROLELOOKUP role = this._dataService.GetDataAccess().GetRoleByDescCodes(value, 600L);
                                if (role != null)
                                    ((AssertedTargetModelVM)egm.SourceObject).ROLE1CODE = role.ROLECODE;
                            }
                        }
                        break;
                    case 4: //Can change either principal or nonprincipal participants
                        switch (egm.ExportTypeCode)
                        {
                            // These columns are calculated, so edits to them are not stored.
                            case (int)ExportColumnTypes.PrimarySex:
                            case (int)ExportColumnTypes.SubjectSex:
                            case (int)ExportColumnTypes.PrimaryBirthDate:
                            case (int)ExportColumnTypes.PrimaryBirthPlace:
                            case (int)ExportColumnTypes.PrimaryBirthLocation:
                                //Calculated fields
                                break;
                            case (int)ExportColumnTypes.SubjectPrincipal:
                                {
                                    // Only the exact text "T" counts as true. "t" or "True" give
                                    // false.
                                    bool newVal = value == "T" ? true : false;
                                    bool primaryChanged = ((AssertedTargetModelVM)egm.SourceObject).ISPRINCIPAL != newVal;
                                    ((AssertedTargetModelVM)egm.SourceObject).ISPRINCIPAL = newVal;

                                    //if line one, update the event summary line
                                    TreeGridRecordVM evtRec;
                                    // Finds the row holding this participant and then its parent
                                    // via FindParentRecord. When a parent is found, it is treated
                                    // as the event whose subject title is regenerated.
                                    TreeGridRecordVM subRec = this.FindWrappingRecord(egm, out evtRec);
                                    TreeGridRecordVM ptRec;
                                    this.FindParentRecord(subRec, out ptRec);
                                    if (ptRec != null)
                                    {
                                        AssertedTargetModelVM eventTarget = (((EventGridModel)ptRec.Model).SourceObject as AssertedTargetModelVM);

                                        // primaryChanged lets PrepareSubjectTitle offer to replace
                                        // a locked title only when the principal flag actually
                                        // changed.
                                        this.PrepareSubjectTitle(eventTarget, primaryChanged);
                                        // While the flag is set, a column-2 value reaching this
                                        // method at level 1 is ignored, so the generated title
                                        // does not lock itself. It is cleared right after.
                                        this._eventNameAutoGenerated = true;
                                        ptRec.Column2Text = eventTarget.TargetSubjectTitle;
                                        this._eventNameAutoGenerated = false;
                                    }
                                }
                                break;
                            case (int)ExportColumnTypes.SubjectAge:
                                ((AssertedTargetModelVM)egm.SourceObject).AGE = this.CleanAgeStr(value);
                                break;
                            case (int)ExportColumnTypes.SubjectCause:
                                ((AssertedTargetModelVM)egm.SourceObject).CAUSE = value;
                                break;
                            case (int)ExportColumnTypes.DetailRationale:
                                ((AssertedTargetModelVM)egm.SourceObject).RATIONALE = value;
                                break;
                            case (int)ExportColumnTypes.DetailInformant:
                                ((AssertedTargetModelVM)egm.SourceObject).INFORMANT = value;
                                break;
                            case (int)ExportColumnTypes.DetailInfoRating:
                                long infoRating = 0;
                                long tmpInfo;
                                if (!String.IsNullOrEmpty(value) && Int64.TryParse(value, out tmpInfo))
                                    infoRating = tmpInfo;
                                ((AssertedTargetModelVM)egm.SourceObject).INFORATING = infoRating;
                                break;
                            case (int)ExportColumnTypes.DetailEvidenceAssessment:
                                ((AssertedTargetModelVM)egm.SourceObject).EVIDENCEASSESSMENT = value;
                                break;
                            case (int)ExportColumnTypes.DetailRemarks:
                                ((AssertedTargetModelVM)egm.SourceObject).REMARKS = value;
                                break;
                            case (int)ExportColumnTypes.DetailSrcDetail:
                                ((AssertedTargetModelVM)egm.SourceObject).SOURCEDETAIL = value;
                                break;
                            case (int)ExportColumnTypes.DetailSourceNotes:
                                ((AssertedTargetModelVM)egm.SourceObject).SOURCEDETAILCOMMENTS = value;
                                break;
                            case (int)ExportColumnTypes.DetailFileRef:
                                ((AssertedTargetModelVM)egm.SourceObject).FilingRef = value;
                                break;
                        }
                        break;
                    // At level 5 only the alias note text is stored. The other listed types are
                    // not editable.
                    case 5: // Details value
                        switch (egm.ExportTypeCode)
                        {
                            case (int)ExportColumnTypes.AkaNoteSet:
                            case (int)ExportColumnTypes.PrimaryBirthDate:
                            case (int)ExportColumnTypes.PrimaryBirthPlace:
                            case (int)ExportColumnTypes.PrimaryBirthLocation:
                                break;
                            case (int)ExportColumnTypes.AkaNote:
                                ((AssertedTargetModelVM)egm.SourceObject).AKANOTE = value;
                                break;
                        }
                        break;
                    // Nothing at level 6 is written back.
                    case 6:
                        switch (egm.ExportTypeCode)
                        {
                            case (int)ExportColumnTypes.AkaNameLocation:
                            case (int)ExportColumnTypes.AkaNameClassification:
                            case (int)ExportColumnTypes.AkaNoteDate:
                            case (int)ExportColumnTypes.AkaNoteEvidenceAssessment:
                            default:
                                break;
                        }
                        break;
                }
            }
            else if (egm.SourceType == ETreeSourceType.SubjectBeh)
            {
                // Every level is matched but none changes anything for subject-behaviour rows.
                switch (egm.Level)
                {
                    case 2: // column 1 isEvent (unless user added type)
                        break;
                    case 3:
                        break;
                    case 4:
                        break;
                    case 5:
                        break;
                    case 6:
                        break;
                }
            }
        }

        /// <summary>
        /// Depth-first pre-order search for the row with rowID across recs and their descendants.
        /// Returns null when no row matches.
        /// </summary>
        private TreeGridRecordVM GetTreeGridRecord(IEnumerable<TreeGridRecordVM> recs, int rowID)
        {
            TreeGridRecordVM retRecVM = null;
            foreach (TreeGridRecordVM rec in recs)
            {
                if (rec.RowID == rowID)
                    return rec;
                if (rec.Children.Count > 0)
                    retRecVM = GetTreeGridRecord(rec.Children, rowID);
                // Returns as soon as a subtree yields a match. A null result from one child is
                // overwritten by later searches.
                if (retRecVM != null)
                    return retRecVM;
            }
            return retRecVM;
        }

        /// <summary>
        /// Rebuilds the tree from scratch. With document data, one top-level row per event goes
        /// into Events. Otherwise, with subject data, each event's row is added to that event's own
        /// TreeRecord. Document data takes precedence, and with neither only the cleanup and
        /// ReorderEvents run.
        /// </summary>
        private void BuildEntireEventsTree(bool forExport)
        {
            if (Events.Count > 0)
                this.CleanEvents();
            if (this._DocDataVM != null)
            {
                foreach (AssertedTargetModelVM atm in this._DocDataVM.Events)
                {
                    Events.Add(this.BuildEventTree(atm, forExport));
                }
            }
            else if (this._SubjDataVM != null)
            {
                foreach (AssertedTargetModelVM atm in this._SubjDataVM.Events)
                {
                    atm.TreeRecord.Add(this.BuildEventTree(atm, forExport));
                }
            }
            this.ReorderEvents();
        }

        /// <summary>
        /// Builds the short subject title. If the event type has zero principals, every sub-group
        /// is named. Otherwise only principals are, and an unknown type counts as 99 principals.
        /// Example: principals Ann, Bob, Cy and Dee give "Ann &amp; Bob + 2 others."
        /// </summary>
        private string GetEventSubjName(AssertedTargetModelVM evtTarget)
        {
            System.Text.StringBuilder subName = new System.Text.StringBuilder();
            int numPrincipals = 0;
            EVENTTYPELOOKUP evt;
            evt = this._dataService.GetEventType(evtTarget.TargetTypeCode.GetValueOrDefault());
            if (evt != null)
            {
                numPrincipals = evt.NUMPRINCIPALS;
            }
            else
            {
                numPrincipals = 99;
            }
            int numSubjects = 0;
            foreach (AssertedTargetModelVM sub in evtTarget.SubGroups)
            {
                if (sub.ISPRINCIPAL)
                    numSubjects++;
            }

            int nameExpanded = 0;

            foreach (AssertedTargetModelVM sub in evtTarget.SubGroups)
            {
                if (numPrincipals == 0 || sub.ISPRINCIPAL)
                {
                    nameExpanded++;
                    // Only the first two selected names are written, and the rest are only
                    // counted.
                    if (nameExpanded < 3)
                    {
                        if (nameExpanded > 1)
                            subName.Append(" & ");
                        subName.Append(sub.SubjectName);
                    }
                }
            }
            string more = "";
            if (nameExpanded > 2)
            {
                more = String.Format(" + {0} others.", nameExpanded - 2);
            }
            subName.Append(more);
            return subName.ToString();
        }

        /// <summary>
        /// Returns the sub-group count in parentheses, for example "(3)", or "No Participants" when
        /// there are none.
        /// </summary>
        private string GetEventSubjectCount(AssertedTargetModelVM atmVM)
        {
            int cntSubj = atmVM.SubGroups.Count;
            string msgSubjCnt = String.Format("({0})", cntSubj.ToString());
            if (cntSubj == 0)
            {
                msgSubjCnt = "No Participants";
            }
            return msgSubjCnt;
        }

        /// <summary>
        /// Selects names in the same way as GetEventSubjName but formats each as last-name-first
        /// according to the subject type. A missing SUBJECT1TYPE becomes type 0.
        /// </summary>
        private string GetEventTitleWithName(AssertedTargetModelVM evtTarget)
        {
            System.Text.StringBuilder subName = new System.Text.StringBuilder();
            int numPrincipals = 0;
            EVENTTYPELOOKUP evt;
            evt = this._dataService.GetEventType(evtTarget.TargetTypeCode.GetValueOrDefault());
            if (evt != null)
            {
                numPrincipals = evt.NUMPRINCIPALS;
            }
            else
            {
                numPrincipals = 99;
            }
            int numSubjects = 0;
            foreach (AssertedTargetModelVM sub in evtTarget.SubGroups)
            {
                if (sub.ISPRINCIPAL)
                    numSubjects++;
            }

            int nameExpanded = 0;

            foreach (AssertedTargetModelVM sub in evtTarget.SubGroups)
            {
                if (numPrincipals == 0 || sub.ISPRINCIPAL)
                {
                    nameExpanded++;
                    if (nameExpanded < 3)
                    {
                        if (nameExpanded > 1)
                            subName.Append(" & ");
                        subName.Append(Fenvalix.Common.TextUtils.BuildLastFirstName(sub.Surname, sub.GivenName, sub.Prefix, sub.Suffix, (ESubjectType)(int)sub.SUBJECT1TYPE.GetValueOrDefault()));
                    }
                }
            }
            string more = "";
            if (nameExpanded > 2)
            {
                more = String.Format(" + {0} others.", nameExpanded - 2);
            }
            subName.Append(more);
            return subName.ToString();
        }

        /// <summary>
        /// Regenerates the subject title from the participants. An empty or unlocked title is
        /// overwritten and left unlocked. A locked title is replaced only when askToChange is true
        /// and the user answers Yes. TITLE2 is refreshed in every case.
        /// </summary>
        private void PrepareSubjectTitle(AssertedTargetModelVM eventTarget, bool askToChange = false)
        {
            string chkName = this.GetEventSubjName(eventTarget);
            if (String.Compare(chkName, eventTarget.TargetSubjectTitle) != 0)
            {
                if (String.IsNullOrEmpty(eventTarget.TargetSubjectTitle) || !eventTarget.TargetTitleLocked)
                {
                    eventTarget.TargetSubjectTitle = chkName;
                    eventTarget.TargetTitleLocked = false;
                }
                else if (!eventTarget.TargetTitleLocked)
                {
                    eventTarget.TargetSubjectTitle = chkName;
                }
                else
                {
                    // The dialog defaults to No. Declining, or not asking at all, keeps the locked
                    // title.
                    if (askToChange && this._dialogService.ShowYesNoMessage(String.Format("Replace event title (subject name) ({0}) with {1}?", eventTarget.TargetSubjectTitle, chkName),
                        "Replace Event Title (Subject Name)", MessageBoxButtonDefault.No))
                    {
                        eventTarget.TargetSubjectTitle = chkName;
                        eventTarget.TargetTitleLocked = false;
                    }
                }
            }
            // Runs even when the subject title was kept, so TITLE2 can differ from a locked
            // TargetSubjectTitle.
            eventTarget.TITLE2 = this.GetEventTitleWithName(eventTarget);
        }
        /// <summary>
        /// Creates the level-1 row for one event with a fresh RowID, ATM source and export code
        /// 100. NumPrincipals starts at 99 until the type is resolved. Rows whose target is not a
        /// target item are logged and returned without children or a column-2 title. Otherwise the
        /// subject title is set, and if the event has a type code, ContinueBuildEventTree adds the
        /// rows beneath it.
        /// </summary>
        private TreeGridRecordVM BuildEventTree(AssertedTargetModelVM eventTarget, bool forExport = false)
        {
            // A RowID is taken even for rows returned early, so numbering can have gaps relative
            // to the rows that get built out.
            EventGridModel egm = new EventGridModel(this, eventTarget)
            {
                TargetID = eventTarget.ItemID,
                RowID = this.GetNextRowID(),
                IsForExport = forExport,
                Column1Text = eventTarget.TargetTitle,
                Editable2 = true,
                IsChecked = true,
                Selectable = true,
                NumPrincipals = 99,
                SequenceNo = eventTarget.SEQUENCENO.GetValueOrDefault(),
                RecType = ETreeRecordType.EventRec,
                ItemType = eventTarget.TargetTypeCode.GetValueOrDefault(),
                ExportTypeCode = 100,
                Level = 1,
                Editable1 = eventTarget.IsUserdefineable,
                SourceType = ETreeSourceType.ATM
            };

            TreeGridRecordVM tgr = new TreeGridRecordVM(egm) { ExternalDataAccess = this._extDataAccess};
            if (eventTarget.IsTargetItem)
            {
                // A missing subject title is generated, left unlocked and mirrored into TITLE2. An
                // existing one is shown as is, locked or not.
                if (String.IsNullOrEmpty(eventTarget.TargetSubjectTitle))
                {
                    string evtSubjName = this.GetEventSubjName(eventTarget);
                    eventTarget.TargetTitleLocked = false;
                    eventTarget.TargetSubjectTitle = evtSubjName;
                    eventTarget.TITLE2 = this.GetEventTitleWithName(eventTarget);
                    tgr.Column2Text = evtSubjName;
                }
                else
                {
                    tgr.Column2Text = eventTarget.TargetSubjectTitle;
                }
                tgr.ParentRec = null;
            }
            else
            {
                Fenvalix.Common.LogUtil.Log(String.Format("ExtAccess:EventModelSupport: ATM item out of order {0}", eventTarget.ItemID), ELogPriority.Information);
                return tgr;
            }

            // Without a type code the event row has no children, and tgr keeps the default
            // principal count.
            if (eventTarget.TargetTypeCode != null)
            {
                //Figure out the number of principals from the event type
                EVENTTYPELOOKUP evtTypeRec = this._dataService.GetEventType(((AssertedTargetModelVM)egm.SourceObject).TargetTypeCode.GetValueOrDefault());
                // An unknown type leaves the principal count at 99.
                if (evtTypeRec != null)
                {
                    tgr.NumPrincipals = evtTypeRec.NUMPRINCIPALS;
                }
                else
                {
                    tgr.NumPrincipals = 99;
                }
                // Needs NumPrincipals set first, because it is assigned just above before the
                // child rows are built.
                this.ContinueBuildEventTree(tgr);
            }
            return tgr;
        }

        #endregion //Private and Not Implemented Methods
    }
}
