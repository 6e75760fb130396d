/*
 * Builds DevExpress spreadsheet worksheets for a report. One method fills a grid page from banded
 * header definitions and a set of dynamic records. Two others add fixed-layout Events and Families
 * sheets from a document data model. The grid page first sizes the visible header band rows and
 * places the main header row below them. It then lays out leaf columns through BuildHeaders and
 * writes one row per record under the header block. The Events and Families sheets share one
 * pattern: a formatted header row 0, then for each top-level item a separator border, a summary
 * row and one row per sub-group entry, with AddAssessmentHeaders and AddAssessmentBlock writing
 * the same four columns in the same order.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Drawing;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

#region Using DevExpress

using DevExpress.Spreadsheet;
using DevExpress.Pdf;
using DevExpress.XtraReports.UI;
using System.Diagnostics.Eventing.Reader;
using System.Windows.Media.Animation;
using System.Windows.Controls;

#endregion

#endregion

namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        #region Fields


        #endregion

        #region Methods

        #region Internal Use Methods for building worksheets

        /// <summary>
        /// Fills a sheet whose layout comes from pageBands: header band rows on top, the main
        /// header row below them, and data rows from docDetails below that. Sheet column i is
        /// paired with pageLeaves[i], and fieldNameDict is only passed through to BuildHeaders.
        /// </summary>
        public void FillWorksheetGridPage(DevExpress.Spreadsheet.Worksheet worksheet, GridBandedPageVM pageBands, DynDataSet docDetails, Dictionary<string, int> fieldNameDict)
        {
            // Stays empty when there are no page bands, which leaves mainHeaderRow at 0 and puts
            // the main header on the first row.
            List<double> pageHeights = new List<double>();

            if (pageBands.PageBands != null && pageBands.PageBands.Count > 0)
            {
                // Row heights come only from the first band, even when more bands follow.
                pageHeights = GetHeaderRowHeights(pageBands.PageBands[0]);
            }

            // Heights are divided by 96 before being applied to rows, the same scale used for the
            // band rows below.
            double mainheaderHeight = pageBands.BaseHeaderHeight/96f;
            int mainHeaderRow = pageHeights.Count;

            // Band levels with zero height hold no header row. For example, heights {20, 0, 30}
            // leave mainHeaderRow at 2, so the main header sits on row index 2.
            foreach(double d in pageHeights)
            {
                if (d == 0) mainHeaderRow--;
            }
            if (mainHeaderRow < 0) mainHeaderRow = 0;

            
            // hdrRow advances only for non-zero heights, so visible band rows are packed into rows
            // 0, 1 and so on with no gaps. With heights {20, 0, 30}, row 0 gets 20/96 and row 1
            // gets 30/96.
            int hdrRow = 0;
            for (int i = 0; i < pageHeights.Count; i ++)
            {
                if (pageHeights[i] == 0) continue;
                worksheet.Rows[hdrRow++].RowHeight = pageHeights[i] / 96f;
            }

            // mainHeaderRow is both the number of visible band rows and the index of the main header row.
            // The first data row is therefore mainHeaderRow + 1.
            worksheet.Rows[mainHeaderRow].Height = mainheaderHeight;

            #region The Headers  The rows go down and first column is across then down for subsequent columns

            // The data loop pairs pageLeaves[i] with sheet column i, so the leaves returned by
            // BuildHeaders must come back in the same order as their columns.
            List<FenvalixTemplateColumnVM> pageLeaves = new List<FenvalixTemplateColumnVM>();
            int nextLeaf = 0;
            if (pageBands.PageBands != null)
            {
                foreach (FenvalixTemplateHeaderBandVM ctb in pageBands.PageBands)
                {
                    // Every band gets the same starting row and column arguments; only nextLeaf,
                    // passed by reference, carries state from one call to the next.
                    pageLeaves.AddRange(BuildHeaders(worksheet, ctb, mainHeaderRow, 0,0, fieldNameDict, ref nextLeaf));
                }
            }
#endregion

            #region The Rows of data

            // rowCnt is incremented before each write, so the first record lands on mainHeaderRow + 1 and
            // rowCnt ends on the last data row written.
            int rowCnt = mainHeaderRow;
            foreach(dynamic rec in docDetails.Records)
            {
                rowCnt++;
                for (int i = 0; i < pageLeaves.Count; i ++)
                {
                    // The record field key is the column's Name minus its first three characters,
                    // so every leaf column must carry a Name of at least three characters, or
                    // Substring throws.
                    string dswhichfield = worksheet.Columns[i].Name.Substring(3);
                    switch (pageLeaves[i].ValueType)
                    {
                        case EInfoValueType.String:
                        case EInfoValueType.Integer:
                        case EInfoValueType.IntType64:
                        case EInfoValueType.FloatType:
                        case EInfoValueType.DoubleType:
                            // Numeric and string values are written as text from ToString, and a
                            // null field gives a null cell value through the ?. operator.
                            worksheet.Cells[rowCnt, i].Value = rec[dswhichfield]?.ToString();
                            break;
                        case EInfoValueType.Boolean:
                            // A null or false flag both give an empty cell; only true writes X.
                            worksheet.Cells[rowCnt, i].Value = (((bool?)rec[dswhichfield]) == true) ? "X" : "";
                            break;
                        case EInfoValueType.DateTime:
                            // The direct cast stores the cell as a date value rather than as text.
                            worksheet.Cells[rowCnt, i].Value = (DateTime)rec[dswhichfield];
                            break;
                        case EInfoValueType.Button: //Control Columns
                            // Control columns get an empty string and no other content.
                            worksheet.Cells[rowCnt, i].Value = "";
                            break;
                        // Any other value type leaves the cell untouched.
                        default:
                            break;

                    }
                }
            }
            int recColCnt = 0;
            foreach (FenvalixTemplateColumnVM ctc in pageLeaves)
            {
                // Only leaves with centered alignment change the data cells; other columns get no
                // horizontal alignment here.
                if (ctc.TextAlignment == System.Windows.TextAlignment.Center)
                {
                    worksheet.GetDataRange();
                    // Centering covers only the data rows, from mainHeaderRow + 1 to rowCnt. The header
                    // block gets its own alignment below.
                    CellRange cr = worksheet.Range.FromLTRB(recColCnt, mainHeaderRow+1, recColCnt, rowCnt);
                    Formatting fm = cr.BeginUpdateFormatting();
                    fm.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
                    cr.EndUpdateFormatting(fm);
                }
                // recColCnt follows the pageLeaves index, matching leaf i to column i.
                recColCnt++;
            }

            #endregion


            // Styles the whole header block, rows 0 to mainHeaderRow, across every leaf column.
            CellRange mainheaderRange = worksheet.Range.FromLTRB(0, 0, pageLeaves.Count - 1, mainHeaderRow);
            Formatting mainheaderFM = mainheaderRange.BeginUpdateFormatting();
            // The header block gets one font, centering, wrapping, and medium black borders on
            // every cell.
            mainheaderFM.Font.Name = "Microsoft Sans Serif";
            mainheaderFM.Font.Size = 9;
            mainheaderFM.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            mainheaderFM.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            mainheaderFM.Alignment.WrapText = true;
            mainheaderFM.Borders.SetAllBorders(System.Drawing.Color.Black, BorderLineStyle.Medium);
            mainheaderRange.EndUpdateFormatting(mainheaderFM);

            // AutoFit runs last, so widths account for both the header text and the data just
            // written.
            worksheet.Columns.AutoFit(0, pageLeaves.Count-1);
        }

        /// <summary>
        /// Adds a sheet named Events with eleven columns, indices 0 to 10: six event columns, the
        /// four assessment columns at 6 to 9, and Remarks at 10. Columns 2 and 3 carry double
        /// headers because event rows put the date and place summary there, while participant rows
        /// put the role and the name as shown.
        /// </summary>
        public void BuildEventsWorksheet(DevExpress.Spreadsheet.Workbook workbook, DocumentDataModelVM infoRec)
        {
            Worksheet ws = workbook.Worksheets.Add();
            ws.Name = "Events";
            // Header styling covers columns 0 to 10, matching the eleven headers written below.
            CellRange mainheaderRange = ws.Range.FromLTRB(0, 0, 10, 0);
            Formatting mainheaderFM = mainheaderRange.BeginUpdateFormatting();
            mainheaderFM.Font.Name = "Microsoft Sans Serif";
            mainheaderFM.Font.Size = 9;
            mainheaderFM.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            mainheaderFM.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            mainheaderFM.Alignment.WrapText = true;
            mainheaderFM.Borders.SetAllBorders(System.Drawing.Color.Black, BorderLineStyle.Medium);
            mainheaderRange.EndUpdateFormatting(mainheaderFM);


            int nextCol = 0;
                ws.Columns[nextCol].ColumnWidth = 1.75;
            ws.Cells[0, nextCol].Value = $"Event Type / Subject Name"; //11
            nextCol++;
                ws.Columns[nextCol].ColumnWidth = 0.70;
            ws.Cells[0, nextCol].Value = $"Primary?";
            nextCol++;
                ws.Columns[nextCol].ColumnWidth = 2;
            ws.Cells[0, nextCol].Value = $"Date / Role";
            nextCol++;
                ws.Columns[nextCol].ColumnWidth = 2;
            ws.Cells[0, nextCol].Value = $"Location / Name as Shown";
            nextCol++;
                ws.Columns[nextCol].ColumnWidth = 2;
            ws.Cells[0, nextCol].Value = $"Place Detail";
            nextCol++;
                ws.Columns[nextCol].ColumnWidth = 2;
            ws.Cells[0, nextCol].Value = $"Description";
            nextCol++;
            // AddAssessmentHeaders fills columns 6 to 9 and returns 10, the Remarks column.
            nextCol = AddAssessmentHeaders(ws, nextCol);
                ws.Columns[nextCol].ColumnWidth = 2;
            ws.Cells[0, nextCol].Value = $"Remarks";
            // end column headers row

            int nextRow = 1;
            // Every data row starts writing from column 0, and nextCol is reset after each row.
            nextCol = 0;
            foreach(AssertedTargetModelVM atm in infoRec.Events)
            {
                // place separation line
                CellRange separatorRange = ws.Range.FromLTRB(0, nextRow, 10, nextRow);
                Formatting newFM = separatorRange.BeginUpdateFormatting();
                newFM.Borders.TopBorder.Color = System.Drawing.Color.Black;
                newFM.Borders.TopBorder.LineStyle = BorderLineStyle.Medium;
                separatorRange.EndUpdateFormatting(newFM);

                // start the event row
                ws.Cells[nextRow, nextCol].Value = atm.TargetTitle ?? "";
                // The Primary? column stays empty on an event row.
                nextCol++; // past subject name
                nextCol++; // past primary
                ws.Cells[nextRow, nextCol].Value = atm.TargetDATE ?? "";
                nextCol++;
                ws.Cells[nextRow, nextCol].Value = atm.PLACESUMMARY ?? "";
                nextCol++;
                ws.Cells[nextRow, nextCol].Value = atm.PLACEDETAIL ?? "";
                nextCol++;
                ws.Cells[nextRow, nextCol].Value = atm.DESCRIPTION ?? "";
                nextCol++;
                // Assessment values land in columns 6 to 9 under the headers from
                // AddAssessmentHeaders, and nextCol comes back as 10 for Remarks.
                nextCol = AddAssessmentBlock(ws, nextCol, nextRow, atm);
                ws.Cells[nextRow, nextCol].Value = atm.REMARKS ?? "";
                nextRow++;
                nextCol = 0;

                // Each sub-group entry gets its own row directly under its event row, with no
                // separator between them.
                foreach (AssertedTargetModelVM atm2 in atm.SubGroups)
                {
                    ws.Cells[nextRow, nextCol].Value = atm2.SubjectName ?? "";
                    nextCol++;
                    // Only principal entries show Yes; the rest stay blank.
                    ws.Cells[nextRow, nextCol].Value = atm2.ISPRINCIPAL ? "Yes" : "";
                    nextCol++;
                    // A null ROLE1CODE is passed to GetRole as 0, and its ROLEDESCRIPTOR fills the
                    // Date / Role column.
                    ws.Cells[nextRow, nextCol].Value = _dataService.GetRole(atm2.ROLE1CODE ?? 0).ROLEDESCRIPTOR;
                    nextCol++;
                    ws.Cells[nextRow, nextCol].Value = atm2.ActualName ?? "";
                    nextCol++; //past Location / Name as shown, we have place detail , description side empty
                                                        // this atm has no place at all, so we skip past the Place Detail // place detail
                    nextCol++; //past place detail
                               // description
                    nextCol++; //past description
                    // The two skipped columns keep sub-group rows aligned, so the assessment block
                    // still starts at column 6.
                    nextCol = AddAssessmentBlock(ws, nextCol, nextRow, atm2);
                    ws.Cells[nextRow, nextCol].Value = atm2.REMARKS ?? "";
                    nextRow++;
                    nextCol = 0;
                }
            }
            // nextRow now points one past the last written row, so this range runs from row 1
            // through that row and gives every data cell top alignment and wrapping.
            CellRange mainbodyRange = ws.Range.FromLTRB(0, 1, 10, nextRow);
            Formatting mainbodyFM = mainbodyRange.BeginUpdateFormatting();
            mainbodyFM.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            mainbodyFM.Alignment.WrapText = true;
            mainbodyRange.EndUpdateFormatting(mainbodyFM);

        }

        /// <summary>
        /// Writes the four assessment headers starting at nextCol and returns nextCol + 4. Called
        /// with 6, it fills columns 6 to 9 and returns 10. Its order must match AddAssessmentBlock.
        /// </summary>
        public int AddAssessmentHeaders(Worksheet worksheet, int nextCol)
        {
            worksheet.Columns[nextCol].ColumnWidth = 2;
            worksheet.Cells[0, nextCol].Value = $"Rationale";
            nextCol++;
            worksheet.Columns[nextCol].ColumnWidth = 1.5;
            worksheet.Cells[0, nextCol].Value = $"Informant";
            nextCol++;
            worksheet.Columns[nextCol].ColumnWidth = 2;
            worksheet.Cells[0, nextCol].Value = $"Evidence Assessment";
            nextCol++;
            worksheet.Columns[nextCol].ColumnWidth = 0.75;
            worksheet.Cells[0, nextCol].Value = $"Confidence Rating";
            nextCol++;
            return nextCol;
        }

        /// <summary>
        /// Writes one item's rationale, informant, evidence assessment and confidence rating into
        /// four cells of row nextRow, in the same order as AddAssessmentHeaders. It returns nextCol
        /// + 4 so the caller can write Remarks next.
        /// </summary>
        public int AddAssessmentBlock(Worksheet worksheet, int nextCol, int nextRow, AssertedTargetModelVM atm)
        {
            worksheet.Cells[nextRow, nextCol].Value = atm.RATIONALE ?? "";
            nextCol++;
            worksheet.Cells[nextRow, nextCol].Value = atm.INFORMANT ?? "";
            nextCol++;
            worksheet.Cells[nextRow, nextCol].Value = atm.EVIDENCEASSESSMENT ?? "";
            nextCol++;
            // A rating of null or 0 is shown as an empty cell; any other value is written as text.
            worksheet.Cells[nextRow, nextCol].Value = atm.INFORATING != null && atm.INFORATING != 0? atm.INFORATING.ToString() : "";
            nextCol++;
            return nextCol;
        }
        /// <summary>
        /// Adds a sheet named Families with ten columns, indices 0 to 9: five subject columns,
        /// assessment columns 5 to 8, and Remarks at 9. Each family gets an italic title row merged
        /// over columns 0 to 4, followed by one row per member.
        /// </summary>
        public void BuildFamiliesWorksheet(DevExpress.Spreadsheet.Workbook workbook, DocumentDataModelVM infoRec)
        {

            Worksheet ws = workbook.Worksheets.Add();
            ws.Name = "Families";
            // Header styling covers columns 0 to 9, the ten headers written below.
            CellRange mainheaderRange = ws.Range.FromLTRB(0, 0, 9, 0);
            Formatting mainheaderFM = mainheaderRange.BeginUpdateFormatting();
            mainheaderFM.Font.Name = "Microsoft Sans Serif";
            mainheaderFM.Font.Size = 9;
            mainheaderFM.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            mainheaderFM.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            mainheaderFM.Alignment.WrapText = true;
            mainheaderFM.Borders.SetAllBorders(System.Drawing.Color.Black, BorderLineStyle.Medium);
            mainheaderRange.EndUpdateFormatting(mainheaderFM);


            int nextCol = 0;
            ws.Columns[nextCol].ColumnWidth = 2;
            ws.Cells[0, nextCol].Value = $"Subject Name";
            nextCol++;
            ws.Columns[nextCol].ColumnWidth = 1;
            ws.Cells[0, nextCol].Value = $"Parent / Child";
            nextCol++;
            ws.Columns[nextCol].ColumnWidth = 2;
            ws.Cells[0, nextCol].Value = $"Name as Shown";
            nextCol++;
            ws.Columns[nextCol].ColumnWidth = 1.35;
            ws.Cells[0, nextCol].Value = $"Relationship to Mother";
            nextCol++;
            ws.Columns[nextCol].ColumnWidth = 1.35;
            ws.Cells[0, nextCol].Value = $"Relationship to Father";
            nextCol++;
            // With nextCol at 5, the assessment headers fill columns 5 to 8 and Remarks lands on
            // 9.
            nextCol = AddAssessmentHeaders(ws, nextCol);
            ws.Columns[nextCol].ColumnWidth = 2;
            ws.Cells[0, nextCol].Value = $"Remarks";
            // end column headers row


            int nextRow = 1;
            nextCol = 0;
            foreach (AssertedTargetModelVM atm in infoRec.Families)
            {
                // place separation line
                CellRange separatorRange = ws.Range.FromLTRB(0, nextRow, 9, nextRow);
                Formatting newFM = separatorRange.BeginUpdateFormatting();
                newFM.Borders.TopBorder.Color = System.Drawing.Color.Black;
                newFM.Borders.TopBorder.LineStyle = BorderLineStyle.Medium;
                separatorRange.EndUpdateFormatting(newFM);

                // make title italic and merge first 5 columns
                CellRange titleRange = ws.Range.FromLTRB(0, nextRow, 4, nextRow);
                Formatting titleFM = titleRange.BeginUpdateFormatting();
                titleFM.Font.FontStyle = SpreadsheetFontStyle.Italic;
                titleRange.EndUpdateFormatting(titleFM);
                ws.MergeCells(ws.Range.FromLTRB(0, nextRow, 4, nextRow));



                // String concatenation turns a null TargetTitle into an empty string, so the cell
                // still reads Family: with nothing after it.
                ws.Cells[nextRow, nextCol].Value = "Family:  " + atm.TargetTitle;
                // Five increments move past the merged title span to column 5, where the family's
                // own assessment block starts.
                nextCol++; // past the subject name
                nextCol++; // past the parent child value
                nextCol++; // past the actual name (child name) as shown
                nextCol++; // past the role 1
                nextCol++; // past the role 2
                nextCol = AddAssessmentBlock(ws, nextCol, nextRow, atm);
                ws.Cells[nextRow, nextCol].Value = atm.REMARKS ?? "";
                nextRow++;
                nextCol = 0;

                foreach (AssertedTargetModelVM atm2 in atm.SubGroups)
                {
                    ws.Cells[nextRow, nextCol].Value = atm2.SubjectName ?? "";
                    nextCol++;
                    // PARENTCHILD is written as the text returned by GetLabel.
                    ws.Cells[nextRow, nextCol].Value = atm2.PARENTCHILD.GetLabel();
                    nextCol++;
                    ws.Cells[nextRow, nextCol].Value = atm2.ActualName ?? "";
                    nextCol++;
                    // Columns 3 and 4 take the descriptors for ROLE1CODE and ROLE2CODE, under the
                    // Relationship to Mother and Relationship to Father headers. A null code is
                    // passed to GetRole as 0.
                    ws.Cells[nextRow, nextCol].Value = _dataService.GetRole(atm2.ROLE1CODE ?? 0).ROLEDESCRIPTOR;
                    nextCol++;
                    ws.Cells[nextRow, nextCol].Value = _dataService.GetRole(atm2.ROLE2CODE ?? 0).ROLEDESCRIPTOR;
                    nextCol++;
                    nextCol = AddAssessmentBlock(ws, nextCol, nextRow, atm2);
                    ws.Cells[nextRow, nextCol].Value = atm2.REMARKS ?? "";
                    nextRow++;
                    nextCol = 0;
                }
            }
            // Body formatting starts at row 1 and runs through nextRow, one past the last written
            // row, applying top alignment and wrapping.
            CellRange mainbodyRange = ws.Range.FromLTRB(0, 1, 10, nextRow);
            Formatting mainbodyFM = mainbodyRange.BeginUpdateFormatting();
            mainbodyFM.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            mainbodyFM.Alignment.WrapText = true;
            mainbodyRange.EndUpdateFormatting(mainbodyFM);

        }



        #endregion

        #endregion
    }
}
