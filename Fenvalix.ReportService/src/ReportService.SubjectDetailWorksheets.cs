/*
 * Builds three worksheets (events, families and information records) for one subject in a
 * DevExpress Spreadsheet workbook. Each Build method appends a new sheet and, if the subject's
 * collection is empty, writes a single message cell. Otherwise it formats the header row, writes
 * the headers left to right with a running column index, then writes the data rows in that same
 * column order. The events and families sheets write a bordered parent row followed by one row per
 * entry in its SubGroups. On those sheets, AddAssessmentHeaders and AddAssessmentBlock insert
 * columns between the fixed columns and Remarks and return the next free index. The
 * information-records sheet chooses optional columns from which collections have items and passes
 * the same flags to AddInfoRecs so row cells line up with the headers.
 */
using System;
using System.Drawing;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Spreadsheet;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.UI;

namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        /// <summary>
        /// Lays out one row per event and, under it, one row per sub-event subject from
        /// evt.SubGroups. Role text comes from _dataService.GetRole.
        /// </summary>
        public void BuildSubjectEventsWorksheet(Workbook workbook, SubjectDataModelVM subject)
        {
            Worksheet worksheet = workbook.Worksheets.Add();
            worksheet.Name = "Events";

            // The sheet is still added when there are no events, but it holds only this message in
            // A1, with no headers or formatting.
            if (subject.Events.Count == 0)
            {
                worksheet.Cells[0, 0].Value = "No events were entered for this subject.";
                return;
            }

            // SET CELL FORMATTING
            CellRange cellRange = worksheet.Range.FromLTRB(0, 0, 10, 0);
            // Only header row 0, columns 0 to 10, gets the font, centering and full borders. Data
            // rows are aligned separately at the end of the method.
            Formatting formatting = cellRange.BeginUpdateFormatting();
            formatting.Font.Name = "Microsoft Sans Serif";
            formatting.Font.Size = 9f;
            formatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            formatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            formatting.Alignment.WrapText = true;
            formatting.Borders.SetAllBorders(Color.Black, BorderLineStyle.Medium);
            cellRange.EndUpdateFormatting(formatting);

            // Running column index: each header block sets a width, writes a label and advances,
            // so column order is simply the order of these blocks.
            int column = 0;

            // COLUMN 0: EVENT TYPE / SUBJECT NAME
            worksheet.Columns[column].ColumnWidth = 1.75;
            worksheet.Cells[0, 0].Value = "Event Type / Subject Name";
            ++column;

            // COLUMN 1: PRIMARY?
            worksheet.Columns[column].ColumnWidth = 0.7;
            worksheet.Cells[0, column].Value = "Primary?";
            ++column;

            // COLUMN 2: DATE / ROLE
            worksheet.Columns[column].ColumnWidth = 2;
            worksheet.Cells[0, column].Value = "Date / Role";
            ++column;

            // COLUMN 3: LOCATION / NAME AS SHOWN
            worksheet.Columns[column].ColumnWidth = 2;
            worksheet.Cells[0, column].Value = "Location / Name as Shown";
            ++column;

            // COLUMN 4: PLACE DETAIL
            worksheet.Columns[column].ColumnWidth = 2;
            worksheet.Cells[0, column].Value = "Place Detail";
            ++column;

            // COLUMN 5: DESCRIPTION
            worksheet.Columns[column].ColumnWidth = 2;
            worksheet.Cells[0, column].Value = "Description";
            ++column;

            // The assessment headers start at column 6, and the returned index is where Remarks
            // goes. The Remarks position therefore depends on how many columns
            // AddAssessmentHeaders writes.
            column = AddAssessmentHeaders(worksheet, column);

            // COLUMN 6: REMARKS
            worksheet.Columns[column].ColumnWidth = 2;
            worksheet.Cells[0, column].Value = "Remarks";

            // Data starts on row 1, directly under the header, and every row starts again at
            // column 0.
            int row = 1;
            column = 0;

            foreach (AssertedTargetModelVM evt in subject.Events)
            {
                // Draw the line above the row, excluding the header.
                cellRange = worksheet.Range.FromLTRB(0, row, 10, row);
                // Only event rows get this top border, so each event and its sub-event rows read
                // as one bordered group.
                formatting = cellRange.BeginUpdateFormatting();
                formatting.Borders.TopBorder.Color = Color.Black;
                formatting.Borders.TopBorder.LineStyle = BorderLineStyle.Medium;
                cellRange.EndUpdateFormatting(formatting);

                // COLUMN 0: EVENT TYPE
                worksheet.Cells[row, column].Value = evt.TargetTitle ?? "";
                ++column;

                // An event row leaves the "Primary?" column blank; only sub-event rows fill it.
                ++column; // No Select collumn

                // COLUMN 1: DATE
                worksheet.Cells[row, column].Value = evt.TargetDATE ?? "";
                ++column;

                //COLUMN 2: PLACE
                worksheet.Cells[row, column].Value = evt.PLACESUMMARY ?? "";
                ++column;

                //COLUMN 3: PLACEDETAIL
                worksheet.Cells[row, column].Value = evt.PLACEDETAIL ?? "";
                ++column;

                //COLUMN 4: DESCRIPTION
                worksheet.Cells[row, column].Value = evt.DESCRIPTION ?? "";
                ++column;

                // The column index is 6 here, the same index the header used, so the assessment
                // cells line up. The returned index is the Remarks cell.
                column = AddAssessmentBlock(worksheet, column, row, evt);

                // COLUMN 5: REMARKS
                worksheet.Cells[row, column].Value = evt.REMARKS ?? "";

                // The row advances before the sub-event loop, so the sub-events follow directly
                // beneath their event.
                ++row;
                column = 0;

                foreach (AssertedTargetModelVM sub in evt.SubGroups)
                {
                    // COLUMN 0: SUB-EVENT SUBJECT NAME
                    worksheet.Cells[row, column].Value = sub.SubjectName ?? "";
                    ++column;

                    // COLUMN 1: IS SUB-EVENT SUBJECT PRIMARY?
                    worksheet.Cells[row, column].Value = sub.ISPRINCIPAL ? "Yes" : "";
                    ++column;

                    // COLUMN 2: ROLE
                    worksheet.Cells[row, column].Value = _dataService.GetRole(sub.ROLE1CODE ?? 0).ROLEDESCRIPTOR;
                    ++column;

                    // COLUMN 3: ACTUALNAME
                    worksheet.Cells[row, column].Value = sub.ActualName ?? "";
                    ++column;
                    // Trace: after ActualName the index is 4. These two increments move it to 5
                    // and then 6, so the assessment block starts at column 6 as it does on the
                    // event row.
                    ++column; // Skip the blank "Place" and "Place Detail" columns.
                    ++column;

                    column = AddAssessmentBlock(worksheet, column, row, sub);

                    // COLUMN 5: REMARKS
                    worksheet.Cells[row, column].Value = sub.REMARKS ?? "";

                    ++row;
                    column = 0;
                }
            }

            // FORMAT ANY TEXT WITH WORDS CROSSING LINE BREAKS TO LINE UP WITH THE TOP.
            cellRange = worksheet.Range.FromLTRB(0, 1, 10, row);
            formatting = cellRange.BeginUpdateFormatting();
            formatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            formatting.Alignment.WrapText = true;
            cellRange.EndUpdateFormatting(formatting);
        }

        /// <summary>
        /// Lays out one merged title row per family followed by one row per member from
        /// family.SubGroups. Mother and father relationships are resolved through
        /// _dataService.GetRole.
        /// </summary>
        public void BuildSubjectFamiliesWorksheet(Workbook workbook, SubjectDataModelVM subject)
        {
            Worksheet worksheet = workbook.Worksheets.Add();
            worksheet.Name = "Families";

            // With no families, the sheet holds only this message in A1.
            if (subject.Families.Count == 0)
            {
                worksheet.Cells[0, 0].Value = "No families were defined for this subject.";
                return;
            }

            // SET CELL FORMATTING
            CellRange cellRange = worksheet.Range.FromLTRB(0, 0, 9, 0);
            Formatting formatting = cellRange.BeginUpdateFormatting();
            formatting.Font.Name = "Microsoft Sans Serif";
            formatting.Font.Size = 9f;
            formatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            formatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            formatting.Alignment.WrapText = true;
            formatting.Borders.SetAllBorders(Color.Black, BorderLineStyle.Medium);
            cellRange.EndUpdateFormatting(formatting);

            int column = 0;

            // COLUMN 0: Subject Name
            worksheet.Columns[column].ColumnWidth = 2;
            worksheet.Cells[0, column].Value = "Subject Name";
            ++column;

            // COLUMN 1: Parent/Child
            worksheet.Columns[column].ColumnWidth = 1;
            worksheet.Cells[0, column].Value = "Parent / Child";
            ++column;

            // COLUMN 2: Name as Shown
            worksheet.Columns[column].ColumnWidth = 2;
            worksheet.Cells[0, column].Value = "Name as Shown";
            ++column;

            // COLUMN 3: Rel to Mother
            worksheet.Columns[column].ColumnWidth = 1.35;
            worksheet.Cells[0, column].Value = "Relationship to Mother";
            ++column;

            // COLUMN 4: Rel to Father
            worksheet.Columns[column].ColumnWidth = 1.35;
            worksheet.Cells[0, column].Value = "Relationship to Father";
            ++column;

            // The assessment headers start at column 5, after the five fixed columns. The returned
            // index is used for Remarks.
            column = AddAssessmentHeaders(worksheet, column);

            // COLUMN 5: Remarks
            worksheet.Columns[column].ColumnWidth = 2;
            worksheet.Cells[0, column].Value = "Remarks";

            int row = 1;
            column = 0;

            foreach (AssertedTargetModelVM family in subject.Families)
            {
                // Draw the line above the row, excluding the header.
                cellRange = worksheet.Range.FromLTRB(0, row, 9, row);
                formatting = cellRange.BeginUpdateFormatting();
                formatting.Borders.TopBorder.Color = Color.Black;
                formatting.Borders.TopBorder.LineStyle = BorderLineStyle.Medium;
                cellRange.EndUpdateFormatting(formatting);

                // Italics and the merge both cover columns 0 to 4, so the family title spans all
                // five fixed columns.
                cellRange = worksheet.Range.FromLTRB(0, row, 4, row);
                formatting = cellRange.BeginUpdateFormatting();
                formatting.Font.FontStyle = SpreadsheetFontStyle.Italic;
                cellRange.EndUpdateFormatting(formatting);

                worksheet.MergeCells(worksheet.Range.FromLTRB(0, row, 4, row));
                // The value goes into column 0, the top-left cell of the merged range. A null
                // TargetTitle gives just "Family:  " because C# string concatenation treats null
                // as empty.
                worksheet.Cells[row, column].Value = "Family:  " + family.TargetTitle;

                // Five increments take the index from 0 to 5, past the merged span, so the
                // family's assessment block starts at column 5 like the header.
                ++column;
                ++column; // skip the default "FAMILY" value.
                ++column;
                ++column;
                ++column;

                column = AddAssessmentBlock(worksheet, column, row, family);

                // COLUMN 5: REMARKS
                worksheet.Cells[row, column].Value = family.REMARKS ?? "";

                ++row;
                column = 0;

                // Member rows are neither merged nor bordered, so they sit under their family's
                // title row.
                foreach (AssertedTargetModelVM member in family.SubGroups)
                {
                    // COLUMN 0: "Subject Name": The name of the subject, which can include an alternate name, an
                    // asserted name, and a name as shown.
                    worksheet.Cells[row, column].Value = member.SubjectName ?? "";
                    ++column;

                    // COLUMN 1: "Parent/Child": "Parent" | "Child" | "Equal"
                    worksheet.Cells[row, column].Value = member.PARENTCHILD.GetLabel();
                    ++column;

                    // COLUMN 2: "Name as Shown": Is this what the document said the family name should be?
                    worksheet.Cells[row, column].Value = member.ActualName ?? "";
                    ++column;

                    // COLUMN 3: "Relationship to Mother":
                    worksheet.Cells[row, column].Value = _dataService.GetRole(member.ROLE1CODE ?? 0).ROLEDESCRIPTOR;
                    ++column;

                    // COLUMN 4: "Relationship to Father":
                    worksheet.Cells[row, column].Value = _dataService.GetRole(member.ROLE2CODE ?? 0).ROLEDESCRIPTOR;
                    ++column;

                    column = AddAssessmentBlock(worksheet, column, row, member);

                    // COLUMN 5: REMARKS
                    worksheet.Cells[row, column].Value = member.REMARKS ?? "";

                    ++row;
                    column = 0;
                }
            }

            // FORMAT ANY TEXT WITH WORDS CROSSING LINE BREAKS TO LINE UP WITH THE TOP.
            cellRange = worksheet.Range.FromLTRB(0, 1, 10, row);
            formatting = cellRange.BeginUpdateFormatting();
            formatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            formatting.Alignment.WrapText = true;
            cellRange.EndUpdateFormatting(formatting);

        }

        /// <summary>
        /// Writes every information record of the subject onto one sheet, group by group. It adds
        /// Subject, Informant and Addressee columns only when a collection that uses them has at
        /// least one record.
        /// </summary>
        public void BuildSubjectInfoRecsWorksheet(Workbook workbook, SubjectDataModelVM subject)
        {
            Worksheet worksheet = workbook.Worksheets.Add();
            worksheet.Name = "Information Records";
            Formatting formatting;

            // These flags control both the header columns and, through AddInfoRecs, the data
            // cells, so the two always agree.
            bool showSubj = false, showInformant = false, showRecipient = false;

            // With no optional columns, the indexes are 0 to 8 for the fixed columns, 9 for Source
            // and 10 for Repository. Each flag shifts Source and Repository right by one.
            int lastColumn = 10;

            // These loops only test whether a collection has any items. Image documents or news
            // records turn on Subject; communication records turn on all three optional columns.
            foreach (SubjectDocDataModelVM _ in subject.ImageDocuments)
            {
                showSubj = true;
            }
            foreach (SubjectDocDataModelVM item in subject.CommunicationRecs)
            {
                showSubj = true;
                showInformant = true;
                showRecipient = true;
            }
            foreach (SubjectDocDataModelVM _ in subject.NewsRecords)
            {
                showSubj = true;
            }

            // Example: with only communication records, lastColumn becomes 13. Subject is 9,
            // Informant 10, Addressee 11, Source 12 and Repository 13.
            if (showSubj) ++lastColumn;
            if (showInformant) ++lastColumn;
            if (showRecipient) ++lastColumn;

            // SET CELL FORMATTING
            CellRange cellRange = worksheet.Range.FromLTRB(0, 0, lastColumn, 0);
            formatting = cellRange.BeginUpdateFormatting();
            formatting.Font.Name = "Microsoft Sans Serif";
            formatting.Font.Size = 9f;
            formatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            formatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            formatting.Alignment.WrapText = true;
            formatting.Borders.SetAllBorders(Color.Black, BorderLineStyle.Medium);
            cellRange.EndUpdateFormatting(formatting);

            // Left and top alignment with wrapping covers rows 1 to 50 only. Records written past
            // row 50 are outside this range.
            cellRange = worksheet.Range.FromLTRB(0, 1, lastColumn, 50);
            formatting = cellRange.BeginUpdateFormatting();
            formatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Left;
            formatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            formatting.Alignment.WrapText = true;
            cellRange.EndUpdateFormatting(formatting);

            int column = 0;

            // COLUMN 0: Information Record ID
            worksheet.Columns[column].ColumnWidth = 0.9;
            worksheet.Cells[0, column].Value = "Information Record ID";
            ++column;

            // COLUMN 1: Alternate ID
            worksheet.Columns[column].ColumnWidth = 1;
            worksheet.Cells[0, column].Value = "Alternate ID";
            ++column;

            // COLUMN 2: User Rating
            worksheet.Columns[column].ColumnWidth = 0.5;
            worksheet.Cells[0, column].Value = "User Rating";
            ++column;

            // COLUMN 3: Record Type
            worksheet.Columns[column].ColumnWidth = 1;
            worksheet.Cells[0, column].Value = "Record Type";
            ++column;

            // COLUMN 4: Year
            worksheet.Columns[column].ColumnWidth = 0.75;
            worksheet.Cells[0, column].Value = "Year";
            ++column;

            // COLUMN 5: Place
            worksheet.Columns[column].ColumnWidth = 3;
            worksheet.Cells[0, column].Value = "Place";
            ++column;

            // COLUMN 6: Main Event
            worksheet.Columns[column].ColumnWidth = 1.25;
            worksheet.Cells[0, column].Value = "Main Event";
            ++column;

            // COLUMN 7: Name as shown
            worksheet.Columns[column].ColumnWidth = 1.5;
            worksheet.Cells[0, column].Value = "Name as shown";
            ++column;

            // COLUMN 8: Role
            worksheet.Columns[column].ColumnWidth = 1;
            worksheet.Cells[0, column].Value = "Role";
            ++column;

            // The optional headers are written in the same order and under the same flags that
            // AddInfoRecs uses, so each value stays under its header.
            if (showSubj)
            {
                // COLUMN 9: Subject/Title
                worksheet.Columns[column].ColumnWidth = 2.5;
                worksheet.Cells[0, column].Value = "Subject/Title";
                ++column;
            }
            if (showInformant)
            {
                // COLUMN 9/10: Informant
                worksheet.Columns[column].ColumnWidth = 1.5;
                worksheet.Cells[0, column].Value = "Informant";
                ++column;
            }
            if (showRecipient)
            {
                // COLUMN 10: Addressee/Interviewer
                worksheet.Columns[column].ColumnWidth = 1.5;
                worksheet.Cells[0, column].Value = "Addressee/Interviewer";
                ++column;
            }

            // COLUMN 11: Source
            worksheet.Columns[column].ColumnWidth = 3;
            worksheet.Cells[0, column].Value = "Source";
            ++column;

            // COLUMN 11: Repository
            worksheet.Columns[column].ColumnWidth = 2;
            worksheet.Cells[0, column].Value = "Repository";
            ++column;

            // nextRow counts the records written so far, and each group starts at nextRow + 1 to
            // skip the header. Example: 3 generic records fill rows 1 to 3, nextRow becomes 3, and
            // the census records start at row 4. The call order sets the group order on the sheet.
            int nextRow = 0;
            nextRow += AddInfoRecs(worksheet, subject.GenericRecs, nextRow + 1, subject.SUBJECT.SUBJECTTYPE, showSubj, showInformant, showRecipient);
            nextRow += AddInfoRecs(worksheet, subject.CensusDocuments, nextRow + 1, subject.SUBJECT.SUBJECTTYPE, showSubj, showInformant, showRecipient);
            nextRow += AddInfoRecs(worksheet, subject.CivilRecs, nextRow + 1, subject.SUBJECT.SUBJECTTYPE, showSubj, showInformant, showRecipient);
            nextRow += AddInfoRecs(worksheet, subject.ReligiousRecs, nextRow + 1, subject.SUBJECT.SUBJECTTYPE, showSubj, showInformant, showRecipient);
            nextRow += AddInfoRecs(worksheet, subject.Directories, nextRow + 1, subject.SUBJECT.SUBJECTTYPE, showSubj, showInformant, showRecipient);
            nextRow += AddInfoRecs(worksheet, subject.ImageDocuments, nextRow + 1, subject.SUBJECT.SUBJECTTYPE, showSubj, showInformant, showRecipient);
            nextRow += AddInfoRecs(worksheet, subject.LandRecords, nextRow + 1, subject.SUBJECT.SUBJECTTYPE, showSubj, showInformant, showRecipient);
            nextRow += AddInfoRecs(worksheet, subject.NewsRecords, nextRow + 1, subject.SUBJECT.SUBJECTTYPE, showSubj, showInformant, showRecipient);
            nextRow += AddInfoRecs(worksheet, subject.CommunicationRecs, nextRow + 1, subject.SUBJECT.SUBJECTTYPE, showSubj, showInformant, showRecipient);
            nextRow += AddInfoRecs(worksheet, subject.OtherRecords, nextRow + 1, subject.SUBJECT.SUBJECTTYPE, showSubj, showInformant, showRecipient);
            nextRow += AddInfoRecs(worksheet, subject.HistoricalRecs, nextRow + 1, subject.SUBJECT.SUBJECTTYPE, showSubj, showInformant, showRecipient);
            nextRow += AddInfoRecs(worksheet, subject.BusinessRecs, nextRow + 1, subject.SUBJECT.SUBJECTTYPE, showSubj, showInformant, showRecipient);

            // When no group had records, this message replaces the first header cell in A1; the
            // other header cells stay.
            if (nextRow == 0)
            {
                worksheet.Cells[0, 0].Value = "No Information Records were entered for this subject.";
                return;
            }
        }

        /// <summary>
        /// Writes one row per record, starting at nextRow, and returns the record count. The caller
        /// adds this count to its own total, because incrementing the int parameter here does not
        /// change the caller's variable.
        /// </summary>
        private int AddInfoRecs(Worksheet worksheet, ChangeTrackingCollection<SubjectDocDataModelVM> infoRecs, int nextRow, int subjectType, bool showSubj, bool showInformant, bool showRecipient)
        {
            foreach (SubjectDocDataModelVM infoRec in infoRecs)
            {
                // Each record row starts at column 0 and follows the header order exactly.
                int column = 0;

                worksheet.Cells[nextRow, column].Value = infoRec.DOCUMENTID.ToString();
                ++column;

                worksheet.Cells[nextRow, column].Value = infoRec.ALTERNATEID;
                ++column;

                // A zero user rating leaves the cell empty instead of showing 0.
                worksheet.Cells[nextRow, column].Value = ((infoRec.USERRATING == 0L) ? string.Empty : infoRec.USERRATING.ToString());
                ++column;

                worksheet.Cells[nextRow, column].Value = infoRec.TEMPLATETITLE;
                ++column;

                worksheet.Cells[nextRow, column].Value = infoRec.YEAR;
                ++column;

                worksheet.Cells[nextRow, column].Value = infoRec.PLACESUMMARY;
                ++column;

                // The event column shows EventType alone, or "EventType: SubEventType" when a
                // sub-type is present.
                worksheet.Cells[nextRow, column].Value = (string.IsNullOrEmpty(infoRec.SubEventType)
                    ? infoRec.EventType
                    : string.Format("{0}: {1}", infoRec.EventType, infoRec.SubEventType));
                ++column;

                // The name as shown is assembled from four name parts, using the subject's type
                // cast to ESubjectType.
                worksheet.Cells[nextRow, column].Value = TextUtils.BuildFullName(infoRec.ACTUALNAME1, infoRec.ACTUALNAME2, infoRec.ACTUALNAME3, infoRec.ACTUALNAME4, (ESubjectType)subjectType);
                ++column;

                worksheet.Cells[nextRow, column].Value = infoRec.ROLEDESC;
                ++column;

                // These cells are written only when the matching header was written, keeping
                // Source and Repository at the same index as their headers.
                if (showSubj)
                {
                    worksheet.Cells[nextRow, column].Value = (infoRec.SUBJECT ?? string.Empty);
                    ++column;
                }
                if (showInformant)
                {
                    worksheet.Cells[nextRow, column].Value = (infoRec.INFORMANT ?? string.Empty);
                    ++column;
                }
                if (showRecipient)
                {
                    worksheet.Cells[nextRow, column].Value = (infoRec.RECIPIENT ?? string.Empty);
                    ++column;
                }

                worksheet.Cells[nextRow, column].Value = (infoRec.SourceLabel ?? string.Empty);
                ++column;

                worksheet.Cells[nextRow, column].Value = (infoRec.RepositoryName ?? string.Empty);
                ++column;

                ++nextRow;
            }

            // Since exactly one row is written per item, Count equals the number of rows this call
            // used.
            return infoRecs.Count;
        }
    }
}
