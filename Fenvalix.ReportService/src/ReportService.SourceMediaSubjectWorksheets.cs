/*
 * Fills DevExpress Spreadsheet worksheets for reports. One helper writes rows of information
 * records from a row the caller chooses. One adds a sheet listing a source's linked media with
 * embedded thumbnails. One lays out a two-column label/value sheet describing a single subject.
 * Each writer walks its input in order and moves explicit row and column counters, so cell
 * positions depend on the order of the writes and on flags that add or drop columns. The subject
 * sheet hands every label/value line to AddRow, which returns the next free row so calls can be
 * chained; none of these methods save the workbook, they only change the one passed in.
 */
using System.IO;
using System;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;
using DevExpress.Spreadsheet;

namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        /// <summary>
        /// Writes one row per record starting at nextRow, using nine fixed columns (0–8), then up
        /// to three optional columns, then Description last. Because optional columns shift
        /// everything after them, Description lands at column 9 when all flags are false and at
        /// column 12 when all are true; with showSubject alone, Subject sits at 9 and Description
        /// at 10. Returns the number of records written, not the next row index, since nextRow is
        /// advanced only locally; an empty collection writes nothing and returns 0.
        /// </summary>
        private int AddInfoRecs(Worksheet worksheet, ChangeTrackingCollection<SourceInfoRecListModelVM> infoRecs, int nextRow, bool showSubject, bool showInformant, bool showRecipient)
        {
            foreach (var rec in infoRecs)
            {
                // The column counter restarts for every record, so each row begins at column 0
                // whatever flags are set.
                int nextCol = 0;
                // DocID
                worksheet.Cells[nextRow, nextCol].Value = rec.DOCUMENTID.ToString();
                nextCol++;
                // Alt ID
                worksheet.Cells[nextRow, nextCol].Value = rec.ALTERNATEID ?? string.Empty;
                nextCol++;
                // Rating
                worksheet.Cells[nextRow, nextCol].Value = rec.USERRATING == 0 ? string.Empty : rec.USERRATING.ToString();
                nextCol++;

                // Template title
                worksheet.Cells[nextRow, nextCol].Value = rec.TEMPLATETITLE;
                nextCol++;

                // Place
                worksheet.Cells[nextRow, nextCol].Value = rec.PLACESUMMARY;
                nextCol++;

                // Event type
                worksheet.Cells[nextRow, nextCol].Value = string.IsNullOrEmpty(rec.SubEventType)
                    ? rec.EventType
                    : string.Format("{0}: {1}", rec.EventType, rec.SubEventType);
                nextCol++;

                // Document date
                worksheet.Cells[nextRow, nextCol].Value = rec.DocumentDate.ToString() ?? string.Empty;
                nextCol++;

                // Subject count
                worksheet.Cells[nextRow, nextCol].Value = rec.SubjectCount;
                nextCol++;

                // Principals
                worksheet.Cells[nextRow, nextCol].Value = rec.Principals ?? string.Empty;
                nextCol++;

                // Subject
                if (showSubject)
                {
                    worksheet.Cells[nextRow, nextCol].Value = rec.SUBJECT ?? string.Empty;
                    nextCol++;
                }

                // Informant
                if (showInformant)
                {
                    worksheet.Cells[nextRow, nextCol].Value = rec.INFORMANT ?? string.Empty;
                    nextCol++;
                }

                // Recipient
                if (showRecipient)
                {
                    worksheet.Cells[nextRow, nextCol].Value = rec.RECIPIENT ?? string.Empty;
                    nextCol++;
                }

                // Description
                worksheet.Cells[nextRow, nextCol].Value = rec.DESCRIPTION ?? string.Empty;
                nextRow++;
            }

            return infoRecs.Count;
        }
        /// <summary>
        /// Adds a new "Media Links" sheet with a header row and one row per linked media item:
        /// Title, File Path, Tags, Description and Thumbnail in columns 0–4. Range formatting is
        /// applied first and values afterwards; the header range and data range both span exactly
        /// those five columns.
        /// </summary>
        public void BuildSourceMediaLinksWorksheet(Workbook workbook, SOURCEVM sourceRec)
        {
            var worksheet = workbook.Worksheets.Add();
            worksheet.Name = "Media Links";

            // Header styling covers row 0, columns 0–4, matching the five header labels written
            // below; the Begin/End formatting pair applies all these settings as one update.
            var headerRange = worksheet.Range.FromLTRB(0, 0, 4, 0);
            var headerFormatting = headerRange.BeginUpdateFormatting();
            headerFormatting.Font.Name = "Microsoft Sans Serif";
            headerFormatting.Font.Size = 9;
            headerFormatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            headerFormatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            headerFormatting.Alignment.WrapText = true;
            headerFormatting.Borders.SetAllBorders(System.Drawing.Color.Black, BorderLineStyle.Medium);
            headerRange.EndUpdateFormatting(headerFormatting);

            // Data rows run from row 1 to row Count, so with 3 links rows 1–3 get centred, wrapped
            // text.
            var cellsRange = worksheet.Range.FromLTRB(0, 1, 4, sourceRec.SourceMediaLinks.Count);
            var cellsRangeFormatting = cellsRange.BeginUpdateFormatting();
            cellsRangeFormatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            cellsRangeFormatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            cellsRangeFormatting.Alignment.WrapText = true;
            cellsRange.EndUpdateFormatting(cellsRangeFormatting);

            // Starts at 0, so a source with no links leaves the thumbnail column width at 0.
            double maxThumbWidthHeight = 0;
            foreach (var media in sourceRec.SourceMediaLinks)
            {
                // Only the widest thumbnail sets the column width, so narrower images share a
                // column sized for the largest; widths 150 and 320 give 320.
                maxThumbWidthHeight = Math.Max(maxThumbWidthHeight, media.Media.THUMBWIDTH);
            }

            // Add headers
            int nextCol = 0;
            worksheet.Columns[nextCol].ColumnWidth = 2;
            worksheet.Cells[0, nextCol].Value = "Title";
            nextCol++;
            worksheet.Columns[nextCol].ColumnWidth = 3;
            worksheet.Cells[0, nextCol].Value = "File Path";
            nextCol++;
            worksheet.Columns[nextCol].ColumnWidth = 2;
            worksheet.Cells[0, nextCol].Value = "Tags";
            nextCol++;
            worksheet.Columns[nextCol].ColumnWidth = 2;
            worksheet.Cells[0, nextCol].Value = "Description";
            nextCol++;
            // The widest thumbnail width is divided by 100, so a width of 320 gives a column width
            // of 3.2.
            worksheet.Columns[nextCol].ColumnWidth = maxThumbWidthHeight / 100;
            worksheet.Cells[0, nextCol].Value = "Thumbnail";

            int nextRow = 1;
            // The header pass left nextCol at 4. It is reset here and again at the end of each
            // item so every data row starts at column 0.
            nextCol = 0;
            foreach (var media in sourceRec.SourceMediaLinks)
            {
                // Row height follows each item's own thumbnail height divided by 100, so 250 gives
                // 2.5. It is set even when the item has no thumbnail bytes.
                worksheet.Rows[nextRow].RowHeight = media.Media.THUMBHEIGHT / 100;

                worksheet.Cells[nextRow, nextCol].Value = media.Media.TITLE ?? "";
                nextCol++;

                worksheet.Cells[nextRow, nextCol].Value = media.Media.FILEPATH ?? "";
                nextCol++;

                worksheet.Cells[nextRow, nextCol].Value = media.Media.TAGS ?? "";
                nextCol++;

                // Unlike the other columns, the description is read from the link record rather
                // than the media record.
                worksheet.Cells[nextRow, nextCol].Value = media.MediaLink.DESCRIPTION ?? "";
                nextCol++;

                // Thumbnail
                if (media.Media.THUMBNAIL != null)
                {
                    // The stored thumbnail bytes are wrapped in a memory stream so the spreadsheet
                    // library can read them as an image source.
                    SpreadsheetImageSource thumbImage = SpreadsheetImageSource.FromStream(new MemoryStream(media.Media.THUMBNAIL));
                    // The picture is anchored to the single cell at column 4 of the current row,
                    // the Thumbnail column.
                    worksheet.Pictures.AddPicture(thumbImage, worksheet.Range.FromLTRB(nextCol, nextRow, nextCol, nextRow),true);
                }

                nextRow++;
                nextCol = 0;
            }
        }
        /// <summary>
        /// Writes a two-column sheet for one subject: a bold merged title in row 0, then
        /// label/value pairs from row 2 downward in groups separated by blank rows. The labels, and
        /// which subject fields fill them, depend on the subject type; the same Name1–Name4, EVENT
        /// and EXTRA fields carry different labels for each type.
        /// </summary>
        public void BuildSubjectWorksheet(Workbook workbook, SubjectDataModelVM subject)
        {
            Worksheet worksheet;
            // When the workbook already holds sheets, its first sheet is taken over and renamed
            // rather than a new one being added.
            if (workbook.Worksheets.Count == 0)
            {
                worksheet = workbook.Worksheets.Add();
            }
            else
            {
                worksheet = workbook.Worksheets[0];
            }
            worksheet.Name = "Subject";

            string subjectTypeStr = string.Empty;
            // Maps the stored integer type to a display label used only in the title; any value
            // outside the five known types reads "Unspecified Type".
            switch (subject.SUBJECT.SUBJECTTYPE)
            {
                case (int)ESubjectType.Person:
                    subjectTypeStr = "Person";
                    break;
                case (int)ESubjectType.Business:
                    subjectTypeStr = "Business";
                    break;
                case (int)ESubjectType.Building:
                    subjectTypeStr = "Real Estate / Building";
                    break;
                case (int)ESubjectType.Ship:
                    subjectTypeStr = "Ship / Vessel";
                    break;
                case (int)ESubjectType.Artifact:
                    subjectTypeStr = "Artifact";
                    break;
                default:
                    subjectTypeStr = "Unspecified Type";
                    break;
            }

            // The title takes the form "Subject (Person):  <full name>", with two spaces after the
            // colon. The raw integer is cast to the enum for name building even when it matches
            // none of the known types.
            string subjTitle = string.Format("Subject ({0}):  {1}", subjectTypeStr, TextUtils.BuildFullName(
                subject.SUBJECT.Name1,
                subject.SUBJECT.Name2,
                subject.SUBJECT.Name3,
                subject.SUBJECT.Name4,
                (ESubjectType)subject.SUBJECT.SUBJECTTYPE));

            // Column 0 holds labels and column 1 holds values; the title spans both because row 0
            // is merged across columns 0–1.
            worksheet.Columns[0].ColumnWidth = 2;
            worksheet.Columns[1].ColumnWidth = 6;
            worksheet.MergeCells(worksheet.Range.FromLTRB(0, 0, 1, 0));

            worksheet.Cells[0, 0].Value = subjTitle;
            worksheet.Rows[0].RowHeight = 0.4;

            // Formatting goes on the top-left cell of the merged range, which holds the title
            // value.
            var cell = worksheet.Cells[0, 0];
            var cellFormatting = cell.BeginUpdateFormatting();
            cellFormatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            cellFormatting.Font.Size = 14;
            cellFormatting.Font.Bold = true;

            cell.EndUpdateFormatting(cellFormatting);

            // Wrapping and top-left alignment cover rows 2–40 only. The longest layout, Person,
            // ends at row 30, so every row written falls inside this range.
            var cellsRange = worksheet.Range.FromLTRB(0, 2, 1, 40);
            var cellsRangeFormatting = cellsRange.BeginUpdateFormatting();
            cellsRangeFormatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Left;
            cellsRangeFormatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            cellsRangeFormatting.Alignment.WrapText = true;
            cellsRange.EndUpdateFormatting(cellsRangeFormatting);

            // Row 1 stays empty as a gap below the title. Each AddRow returns the next row, and a
            // bare nextRow++ leaves a blank separator row.
            int nextRow = 2;
            // Only the five known types write rows; any other value matches no case and leaves
            // just the title.
            switch ((ESubjectType)subject.SUBJECT.SUBJECTTYPE)
            {
                // Person rows: General 2–6, blank 7, Name 8–15, blank 16, Vital 17–24, blank 25,
                // Contact 26–28, blank 29, Remarks 30.
                case (ESubjectType.Person):
                    // General
                    nextRow = AddRow(worksheet, nextRow, "Fenvalix ID", subject.SUBJECT.SUBJECTID.ToString());
                    nextRow = AddRow(worksheet, nextRow, "Alternate ID", subject.SUBJECT.ALTERNATEID);
                    // The labels of the two user-defined fields come from the configured options,
                    // read again for each row; every type repeats this pattern.
                    nextRow = AddRow(worksheet, nextRow, _configService.GetOptions().UserField1Header, subject.SUBJECT.ALTFIELD1);
                    nextRow = AddRow(worksheet, nextRow, _configService.GetOptions().UserField2Header, subject.SUBJECT.ALTFIELD2);
                    nextRow = AddRow(worksheet, nextRow, "Date Last Updated", DateTimeUtils.DateTimeString(subject.SUBJECT.UPDATEDDATE));
                    nextRow++;

                    // Name
                    nextRow = AddRow(worksheet, nextRow, "Surname", subject.SUBJECT.Name1);
                    nextRow = AddRow(worksheet, nextRow, "Given Name(s)", subject.SUBJECT.Name2);
                    nextRow = AddRow(worksheet, nextRow, "Name Prefix", subject.SUBJECT.Name3);
                    nextRow = AddRow(worksheet, nextRow, "Name Suffix", subject.SUBJECT.Name4);
                    nextRow = AddRow(worksheet, nextRow, "Nickname", subject.SUBJECT.NICKNAME);
                    nextRow = AddRow(worksheet, nextRow, "Alias Name", subject.SUBJECT.ALIAS);
                    nextRow = AddRow(worksheet, nextRow, "Other Surnames", subject.SUBJECT.OTHERSURNAMES);
                    nextRow = AddRow(worksheet, nextRow, "Married Surnames", subject.SUBJECT.MARRIEDNAMES);
                    nextRow++;

                    // Vital
                    nextRow = AddRow(worksheet, nextRow, "Sex", subject.SUBJECT.SEX);
                    // Vital dates and locations go in as stored strings, while the last-updated
                    // date is formatted through DateTimeUtils.
                    nextRow = AddRow(worksheet, nextRow, "Birth Date", subject.SUBJECT.EVENT1DATE);
                    nextRow = AddRow(worksheet, nextRow, "Birth Location", subject.SUBJECT.EVENT1LOCATION);
                    nextRow = AddRow(worksheet, nextRow, "Marriage Date(s)", subject.SUBJECT.EVENT2DATE);
                    nextRow = AddRow(worksheet, nextRow, "Marriage Location(s)", subject.SUBJECT.EVENT2LOCATION);
                    nextRow = AddRow(worksheet, nextRow, "Death Date", subject.SUBJECT.EVENT3DATE);
                    nextRow = AddRow(worksheet, nextRow, "Death Location", subject.SUBJECT.EVENT3LOCATION);
                    // The boolean is rendered as "Yes" or "No".
                    nextRow = AddRow(worksheet, nextRow, "Is living?", subject.SUBJECT.ISLIVING ? "Yes" : "No");
                    nextRow++;

                    // Contact
                    nextRow = AddRow(worksheet, nextRow, "Contact Address", subject.SUBJECT.EXTRA1);
                    nextRow = AddRow(worksheet, nextRow, "Contact Phone", subject.SUBJECT.EXTRA2);
                    nextRow = AddRow(worksheet, nextRow, "Contact Email", subject.SUBJECT.EXTRA3);
                    nextRow++;

                    nextRow = AddRow(worksheet, nextRow, "Remarks", subject.SUBJECT.REMARKS);

                    break;

                // Business rows: General 2–6, blank 7, Name 8–10, blank 11, then opening and
                // closing details, Description and Remarks on rows 12–17 with no blank row between
                // them.
                case (ESubjectType.Business):
                    // General
                    nextRow = AddRow(worksheet, nextRow, "Fenvalix ID", subject.SUBJECT.SUBJECTID.ToString());
                    nextRow = AddRow(worksheet, nextRow, "Alternate ID", subject.SUBJECT.ALTERNATEID);
                    nextRow = AddRow(worksheet, nextRow, _configService.GetOptions().UserField1Header, subject.SUBJECT.ALTFIELD1);
                    nextRow = AddRow(worksheet, nextRow, _configService.GetOptions().UserField2Header, subject.SUBJECT.ALTFIELD2);
                    nextRow = AddRow(worksheet, nextRow, "Date Last Updated", DateTimeUtils.DateTimeString(subject.SUBJECT.UPDATEDDATE));
                    nextRow++;

                    // Name
                    nextRow = AddRow(worksheet, nextRow, "Name of business", subject.SUBJECT.Name1);
                    nextRow = AddRow(worksheet, nextRow, "Type of business", subject.SUBJECT.ENTITYTYPE);
                    nextRow = AddRow(worksheet, nextRow, "Owner's Name", subject.SUBJECT.Name2);
                    nextRow++;

                    // Business
                    nextRow = AddRow(worksheet, nextRow, "Date Opened", subject.SUBJECT.EVENT1DATE);
                    nextRow = AddRow(worksheet, nextRow, "Opening Location", subject.SUBJECT.EVENT1LOCATION);
                    nextRow = AddRow(worksheet, nextRow, "Date Closed", subject.SUBJECT.EVENT2DATE);
                    nextRow = AddRow(worksheet, nextRow, "Final Location", subject.SUBJECT.EVENT2LOCATION);
                    nextRow = AddRow(worksheet, nextRow, "Description", subject.SUBJECT.DESCRIPTION);

                    nextRow = AddRow(worksheet, nextRow, "Remarks", subject.SUBJECT.REMARKS);
                    break;

                case (ESubjectType.Building):
                    // General
                    nextRow = AddRow(worksheet, nextRow, "Fenvalix ID", subject.SUBJECT.SUBJECTID.ToString());
                    nextRow = AddRow(worksheet, nextRow, "Alternate ID", subject.SUBJECT.ALTERNATEID);
                    nextRow = AddRow(worksheet, nextRow, _configService.GetOptions().UserField1Header, subject.SUBJECT.ALTFIELD1);
                    nextRow = AddRow(worksheet, nextRow, _configService.GetOptions().UserField2Header, subject.SUBJECT.ALTFIELD2);
                    nextRow = AddRow(worksheet, nextRow, "Date Last Updated", DateTimeUtils.DateTimeString(subject.SUBJECT.UPDATEDDATE));
                    nextRow++;

                    // Name
                    nextRow = AddRow(worksheet, nextRow, "Name of property", subject.SUBJECT.Name1);
                    nextRow = AddRow(worksheet, nextRow, "Type of real estate", subject.SUBJECT.ENTITYTYPE);
                    nextRow = AddRow(worksheet, nextRow, "Street Number", subject.SUBJECT.Name2);
                    nextRow = AddRow(worksheet, nextRow, "Current street name", subject.SUBJECT.Name3);
                    nextRow = AddRow(worksheet, nextRow, "Former street name", subject.SUBJECT.Name4);
                    // The property location is built from six administrative place levels,
                    // separate from the event location written further down.
                    nextRow = AddRow(worksheet, nextRow, "Location", TextUtils.BuildPlaceName(
                        subject.SUBJECT.ADM0PLACE,
                        subject.SUBJECT.ADM1PLACE,
                        subject.SUBJECT.ADM2PLACE,
                        subject.SUBJECT.ADM3PLACE,
                        subject.SUBJECT.ADM4PLACE,
                        subject.SUBJECT.ADM5PLACE));
                    // Latitude and longitude pass through AddRow's string parameter, so they land
                    // as text, not numeric cells.
                    nextRow = AddRow(worksheet, nextRow, "Latitude", subject.SUBJECT.PLACELATITUDE);
                    nextRow = AddRow(worksheet, nextRow, "Longitude", subject.SUBJECT.PLACELONGITUDE);
                    nextRow++;

                    // RealEstate
                    nextRow = AddRow(worksheet, nextRow, "Date built", subject.SUBJECT.EVENT1DATE);
                    nextRow = AddRow(worksheet, nextRow, "Location", subject.SUBJECT.EVENT1LOCATION);
                    nextRow = AddRow(worksheet, nextRow, "Date destroyed", subject.SUBJECT.EVENT2DATE);
                    nextRow = AddRow(worksheet, nextRow, "Description", subject.SUBJECT.DESCRIPTION);

                    nextRow = AddRow(worksheet, nextRow, "Remarks", subject.SUBJECT.REMARKS);
                    break;

                // Ship rows: General 2–6, blank 7, Name 8–12, blank 13, then voyage dates,
                // Description and Remarks on rows 14–17.
                case (ESubjectType.Ship):
                    // General
                    nextRow = AddRow(worksheet, nextRow, "Fenvalix ID", subject.SUBJECT.SUBJECTID.ToString());
                    nextRow = AddRow(worksheet, nextRow, "Alternate ID", subject.SUBJECT.ALTERNATEID);
                    nextRow = AddRow(worksheet, nextRow, _configService.GetOptions().UserField1Header, subject.SUBJECT.ALTFIELD1);
                    nextRow = AddRow(worksheet, nextRow, _configService.GetOptions().UserField2Header, subject.SUBJECT.ALTFIELD2);
                    nextRow = AddRow(worksheet, nextRow, "Date Last Updated", DateTimeUtils.DateTimeString(subject.SUBJECT.UPDATEDDATE));
                    nextRow++;

                    // Name
                    nextRow = AddRow(worksheet, nextRow, "Name of ship", subject.SUBJECT.Name1);
                    nextRow = AddRow(worksheet, nextRow, "Type of ship", subject.SUBJECT.ENTITYTYPE);
                    nextRow = AddRow(worksheet, nextRow, "Country of Registration", subject.SUBJECT.Name2);
                    nextRow = AddRow(worksheet, nextRow, "Call sign", subject.SUBJECT.Name3);
                    nextRow = AddRow(worksheet, nextRow, "Owner's Name", subject.SUBJECT.Name4);
                    nextRow++;

                    // Ship
                    nextRow = AddRow(worksheet, nextRow, "Date of first known voyage", subject.SUBJECT.EVENT1DATE);
                    nextRow = AddRow(worksheet, nextRow, "Date of last known voyage", subject.SUBJECT.EVENT2DATE);
                    nextRow = AddRow(worksheet, nextRow, "Description", subject.SUBJECT.DESCRIPTION);

                    nextRow = AddRow(worksheet, nextRow, "Remarks", subject.SUBJECT.REMARKS);
                    break;

                // Artifact rows end at row 21. The owner's contact comes from EXTRA2 and the
                // provenance from EXTRA1, the same fields that Person shows as contact phone and
                // contact address.
                case (ESubjectType.Artifact):
                    // General
                    nextRow = AddRow(worksheet, nextRow, "Fenvalix ID", subject.SUBJECT.SUBJECTID.ToString());
                    nextRow = AddRow(worksheet, nextRow, "Alternate ID", subject.SUBJECT.ALTERNATEID);
                    nextRow = AddRow(worksheet, nextRow, _configService.GetOptions().UserField1Header, subject.SUBJECT.ALTFIELD1);
                    nextRow = AddRow(worksheet, nextRow, _configService.GetOptions().UserField2Header, subject.SUBJECT.ALTFIELD2);
                    nextRow = AddRow(worksheet, nextRow, "Date Last Updated", DateTimeUtils.DateTimeString(subject.SUBJECT.UPDATEDDATE));
                    nextRow++;

                    // Name
                    nextRow = AddRow(worksheet, nextRow, "Name of artifact", subject.SUBJECT.Name1);
                    nextRow = AddRow(worksheet, nextRow, "Type of artifact", subject.SUBJECT.ENTITYTYPE);
                    nextRow = AddRow(worksheet, nextRow, "Maker of artifact", subject.SUBJECT.Name2);
                    nextRow = AddRow(worksheet, nextRow, "Original owner", subject.SUBJECT.Name3);
                    nextRow = AddRow(worksheet, nextRow, "Current owner", subject.SUBJECT.Name4);
                    nextRow = AddRow(worksheet, nextRow, "Owner's contact information", subject.SUBJECT.EXTRA2);
                    nextRow++;

                    // Artifact
                    nextRow = AddRow(worksheet, nextRow, "Date made", subject.SUBJECT.EVENT1DATE);
                    nextRow = AddRow(worksheet, nextRow, "Original Location", subject.SUBJECT.EVENT1LOCATION);
                    nextRow = AddRow(worksheet, nextRow, "Date lost / destroyed", subject.SUBJECT.EVENT2DATE);
                    nextRow = AddRow(worksheet, nextRow, "Last Location", subject.SUBJECT.EVENT2LOCATION);

                    nextRow = AddRow(worksheet, nextRow, "Description", subject.SUBJECT.DESCRIPTION);
                    nextRow = AddRow(worksheet, nextRow, "Provenance", subject.SUBJECT.EXTRA1);

                    nextRow = AddRow(worksheet, nextRow, "Remarks", subject.SUBJECT.REMARKS);
                    break;
            }
        }

        /// <summary>
        /// Writes the label in column 0 and the value in column 1 of rowIdx and returns rowIdx + 1,
        /// so callers chain it as nextRow = AddRow(...); rowIdx 5 writes row 5 and returns 6.
        /// </summary>
        private int AddRow(Worksheet worksheet, int rowIdx, string label, string value)
        {
            worksheet.Cells[rowIdx, 0].Value = label;
            worksheet.Cells[rowIdx, 1].Value = value;

            rowIdx++;
            return rowIdx;
        }
    }
}
