/*
 * Adds worksheets to a DevExpress Workbook for a spreadsheet export: a research objectives list, a
 * repository detail sheet, a sheet of external sync links, a source detail sheet and a sheet of a
 * source's information records. Each builder takes the workbook plus one record and names its
 * sheet. It styles a header row or title cell inside a BeginUpdateFormatting/EndUpdateFormatting
 * pair, then writes values while carrying a nextRow counter. The repository and source builders
 * may take over the workbook's first sheet instead of adding one, while the objectives, links and
 * information-record builders always append a new sheet. Values come from the passed view models
 * and, for the links and the source field layout, from _dataService.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.IO;
using System.Windows;
using System.Xml;
using DevExpress.Spreadsheet;
using Formatting = DevExpress.Spreadsheet.Formatting;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.UI;

using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using EXTERNALSYNC = Fenvalix.Models.EXTERNALSYNC;

namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        /// <summary>
        /// Writes one header row and then one row per research objective, starting at row 1 in the
        /// order the project's collection yields them; an empty collection leaves only the header
        /// row.
        /// </summary>
        private void BuildObjectivesListWorksheet(Workbook workbook, PROJECTVM project)
        {
            Worksheet objWS = workbook.Worksheets.Add();
            objWS.Name = "Objectives";
            CellRange cr;
            Formatting fmt;

            // The header styling spans columns 0 through 10 of row 0, which is wider than the nine
            // header cells written below.
            cr = objWS.Range.FromLTRB(0, 0, 10, 0);
            fmt = cr.BeginUpdateFormatting();
            fmt.Font.Name = "Microsoft Sans Serif";
            fmt.Font.Size = 9;
            fmt.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            fmt.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            fmt.Alignment.WrapText = true;
            fmt.Borders.SetAllBorders(System.Drawing.Color.Black, BorderLineStyle.Medium);
            cr.EndUpdateFormatting(fmt);

            // Each header step sets a column width and a caption and then advances column, so the
            // captions here fix the column order that the data loop below must follow.
            int column = 0;
            objWS.Columns[column].ColumnWidth = 1.00;
            objWS.Cells[0, column].Value = "Objective ID";
            column++;
            objWS.Columns[column].ColumnWidth = 1.75;
            objWS.Cells[0, column].Value = "Objective Title";
            column++;
            objWS.Columns[column].ColumnWidth = 1.00;
            objWS.Cells[0, column].Value = "Alternate ID";
            column++;
            objWS.Columns[column].ColumnWidth = 0.50;
            objWS.Cells[0, column].Value = "Priority";
            column++;
            objWS.Columns[column].ColumnWidth = 0.75;
            objWS.Cells[0, column].Value = "Completed";
            column++;
            objWS.Columns[column].ColumnWidth = 2.00;
            objWS.Cells[0, column].Value = "Objective";
            column++;
            objWS.Columns[column].ColumnWidth = 2.00;
            objWS.Cells[0, column].Value = "Conclusions";
            column++;
            objWS.Columns[column].ColumnWidth = 2.00;
            objWS.Cells[0, column].Value = "Last Date Updated";
            column++;
            objWS.Columns[column].ColumnWidth = 2.00;
            objWS.Cells[0, column].Value = "Comments";

            int nextRow = 1;
            column = 0;
            foreach(RESEARCHOBJECTIVEVM obj in project.ResearchObjectives)
            {
                CellRange crLine;
                Formatting fmtLine;
                // Every data row gets a medium black top border across columns 0 to 10, which
                // draws the line between one objective and the next.
                crLine = objWS.Range.FromLTRB(0, nextRow, 10, nextRow);
                fmtLine = crLine.BeginUpdateFormatting();
                fmtLine.Borders.TopBorder.Color = System.Drawing.Color.Black;
                fmtLine.Borders.TopBorder.LineStyle = BorderLineStyle.Medium;
                crLine.EndUpdateFormatting(fmtLine);

                // The values are written in the same order as the header captions; text fields
                // fall back to an empty string when null.
                objWS.Cells[nextRow, column].Value = obj.RESEARCHOBJECTIVEID;
                column++;
                objWS.Cells[nextRow, column].Value = obj.TITLE ?? "";
                column++;
                objWS.Cells[nextRow, column].Value = obj.ALTERNATEID ?? "";
                column++;
                objWS.Cells[nextRow, column].Value = obj.PRIORITYRATING;
                column++;
                objWS.Cells[nextRow, column].Value = obj.COMPLETED.ToString() ?? "";
                column++;
                objWS.Cells[nextRow, column].Value = obj.OBJECTIVE ?? "";
                column++;
                objWS.Cells[nextRow, column].Value = obj.CONCLUSION ?? "";
                column++;
                objWS.Cells[nextRow, column].Value = obj.UpdatedDateStr ?? "";
                column++;
                objWS.Cells[nextRow, column].Value = obj.COMMENTS ?? "";

                nextRow++;
                // column is reset after each row so that the next objective starts again in column
                // 0.
                column=0;
            }
            CellRange crs;
            Formatting fmts;

            // nextRow is one past the last written row here, so this top-aligned, wrapping style
            // covers every data row plus the blank row below them.
            crs = objWS.Range.FromLTRB(0, 1, 10, nextRow);
            fmts = crs.BeginUpdateFormatting();
            fmts.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            fmts.Alignment.WrapText = true;
            crs.EndUpdateFormatting(fmts);
        }

        /// <summary>
        /// Lays out a two-column label/value sheet for one repository, with a bold title in the
        /// merged top row and the fields grouped into blocks separated by blank rows.
        /// </summary>
        private void BuildRepositoryWorksheet(Workbook workbook, REPOSITORYVM repos)
        {
            Worksheet reposWS;
            // The sheet is chosen in this order: an empty workbook gets a new sheet, a first sheet
            // still named "Sheet1" is reused and renamed, and any other workbook gets a new sheet
            // appended.
            if(workbook.Worksheets.Count == 0)
            {
                reposWS = workbook.Worksheets.Add();
            }
            else if (workbook.Worksheets[0].Name == "Sheet1")
            {
                reposWS = workbook.Worksheets[0];
            }
            else
            {
                reposWS = workbook.Worksheets.Add();
            }
            reposWS.Name = "Repository";
            string repoName = String.Format("Repository:  {0}", repos.REPOSITORYNAME);

            reposWS.Columns[0].ColumnWidth = 2;
            reposWS.Columns[1].ColumnWidth = 6;
            // Row 0, columns 0 and 1, are merged so that the title can run across both the label
            // and value columns.
            reposWS.MergeCells(reposWS.Range.FromLTRB(0, 0, 1, 0));
            reposWS.Cells[0, 0].Value = repoName;
            reposWS.Rows[0].RowHeight = 0.4;

            Cell titleCell = reposWS.Cells[0, 0];
            Formatting titleFmt = titleCell.BeginUpdateFormatting();
            titleFmt.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            titleFmt.Font.Size = 14;
            titleFmt.Font.Bold = true;
            titleCell.EndUpdateFormatting(titleFmt);


            CellRange crs;
            // Rows 2 through 40 are pre-styled left and top aligned with wrapping, which covers
            // every row the AddRow calls below fill, including the blank separator rows.
            crs = reposWS.Range.FromLTRB(0, 2, 1, 40);
            Formatting fmts = crs.BeginUpdateFormatting();
            fmts.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Left;
            fmts.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            fmts.Alignment.WrapText = true;
            crs.EndUpdateFormatting(fmts);


            int nextRow = 2;
            // Each AddRow result is stored back in nextRow and used as the row for the next call,
            // so these calls must stay in sequence.
            nextRow = AddRow(reposWS, nextRow, "Repository ID", repos.REPOSITORYID.ToString());
            nextRow = AddRow(reposWS, nextRow, "Alternate ID", repos.ALTERNATEID);
            nextRow = AddRow(reposWS, nextRow, "Date Last Updated", DateTimeUtils.DateTimeString(repos.UPDATEDDATE));
            // A bare increment leaves one empty row that separates the identity block from the
            // address block; the same is done before the contact block and before the notes.
            nextRow++;
            nextRow = AddRow(reposWS, nextRow, "Address", repos.ADDRESS1);
            nextRow = AddRow(reposWS, nextRow, "Address (2)", repos.ADDRESS2);
            nextRow = AddRow(reposWS, nextRow, "City", repos.CITY);
            nextRow = AddRow(reposWS, nextRow, "State", repos.STATE);
            nextRow = AddRow(reposWS, nextRow, "Country", repos.COUNTRY);
            nextRow = AddRow(reposWS, nextRow, "Postal Code", repos.POSTALCODE);
            nextRow++;
            nextRow = AddRow(reposWS, nextRow, "Home page URL", repos.HOMEPAGEURL);
            nextRow = AddRow(reposWS, nextRow, "EMail", repos.EMAIL);
            nextRow = AddRow(reposWS, nextRow, "Phone (1)", repos.PHONE1);
            nextRow = AddRow(reposWS, nextRow, "Phone (2)", repos.PHONE2);
            nextRow++;
            nextRow = AddRow(reposWS, nextRow, "Address Notes", repos.ADDRNOTES);
        }


        /// <summary>
        /// Appends an "External Links" sheet that lists the external sync records fetched for recID
        /// under the given sync type, one row per link.
        /// </summary>
        public void BuildSyncLinksWorksheet(Workbook workbook, long recID, ESyncType syncType)
        {
            Worksheet syncLinksWS;
            syncLinksWS = workbook.Worksheets.Add();
            syncLinksWS.Name = "External Links";

            List<EXTERNALSYNC> syncLinks = _dataService.GetExternalLinksByFenvalixID(syncType, recID);

            // When no links exist, the sheet holds only a message in A1 built from the sync type's
            // MemberName(), and no headers or styling are added.
            if(syncLinks.Count == 0)
            {
                syncLinksWS.Cells[0,0].Value = $"No external links for this {syncType.MemberName()}.";
                return;
            }

            CellRange crs;
            // The header styling covers columns 0 to 6 of row 0, while only the first four columns
            // receive captions.
            crs = syncLinksWS.Range.FromLTRB(0, 0, 6, 0);
            Formatting fmt = crs.BeginUpdateFormatting();
            fmt.Font.Name = "Microsoft Sans Serif";
            fmt.Font.Size = 9;
            fmt.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            fmt.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            fmt.Alignment.WrapText = true;
            fmt.Borders.SetAllBorders(System.Drawing.Color.Black, BorderLineStyle.Medium);
            crs.EndUpdateFormatting(fmt);

            // Rows 1 to 50 are pre-styled left and top aligned with wrapping; links written below
            // row 50 keep the default style.
            crs = syncLinksWS.Range.FromLTRB(0, 1, 6, 50);
            Formatting fmts = crs.BeginUpdateFormatting();
            fmts.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Left;
            fmts.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            fmts.Alignment.WrapText = true;
            crs.EndUpdateFormatting(fmts);


            int column = 0;
            syncLinksWS.Columns[column].ColumnWidth = 4;
            syncLinksWS.Cells[0, column].Value = "External File";
            column++;
            syncLinksWS.Columns[column].ColumnWidth = 1.25;
            syncLinksWS.Cells[0, column].Value = "File Type";
            column++;
            syncLinksWS.Columns[column].ColumnWidth = 1;
            syncLinksWS.Cells[0, column].Value = "External Record ID";
            column++;
            syncLinksWS.Columns[column].ColumnWidth = 1.25;
            syncLinksWS.Cells[0, column].Value = "Last Exported";
            column++;

            // Links are written from row 1 down, in the order the data service returned them.
            int nextRow = 1;
            foreach(EXTERNALSYNC link in syncLinks)
            {
               AddSyncLink(syncLinksWS, link, nextRow);
                nextRow++;
            }
        }

        /// <summary>
        /// Writes one link into the given row, using columns 0 to 3 in the same order as the header
        /// captions: file path, file type, external ID and updated date.
        /// </summary>
        private void AddSyncLink(Worksheet worksheet, EXTERNALSYNC syncItem, int nextRow)
        {
            worksheet.Cells[nextRow, 0].Value = syncItem.SYNCFILEPATH;
            worksheet.Cells[nextRow, 1].Value = syncItem.ExternalFileType;
            worksheet.Cells[nextRow, 2].Value = syncItem.SYNCID1;
            worksheet.Cells[nextRow, 3].Value = syncItem.UpdatedDate;

        }

        /// <summary>
        /// Builds a label/value sheet for one source, listing each visible field of the current
        /// source layout next to its value.
        /// </summary>
        private void BuildSourceWorksheet(Workbook workbook, SOURCEVM source)
        {
            Worksheet sourceWS;
            // A workbook that already has sheets gives up its sheet at index 0, which is renamed
            // "Source" and written over, so this must run before any other sheet is placed first.
            if (workbook.Worksheets.Count == 0)
            {
                sourceWS = workbook.Worksheets.Add();
            }
            else
            {
                sourceWS = workbook.Worksheets[0];
            }
            sourceWS.Name = "Source";
            ChangeTrackingCollection<FieldModelVM> fldLayout = _dataService.GetCurrentSourceLayout().Fields;
            // Both widths start at 200, so each column is at least 200/100 = 2 wide; for example,
            // a largest label width of 350 gives column 0 a width of 3.5.
            double maxCtlWidth = 200, maxLblWidth = 200;
            foreach(FieldModelVM fm in fldLayout)
            {
                maxCtlWidth = Math.Max(fm.CONTROLWIDTH, maxCtlWidth);
                maxLblWidth = Math.Max(fm.LABELWIDTH, maxLblWidth);
            }

            string sourceName = source.SOURCELABEL;

            sourceWS.Columns[0].ColumnWidth = maxLblWidth / 100;
            sourceWS.Columns[1].ColumnWidth = maxCtlWidth / 100;
            // Row 0, columns 0 and 1, are merged to hold the source label as a bold 14 point
            // title.
            sourceWS.MergeCells(sourceWS.Range.FromLTRB(0, 0, 1, 0));
            sourceWS.Cells[0, 0].Value = sourceName;
            sourceWS.Rows[0].RowHeight = 0.4;
            Cell titleCell = sourceWS.Cells[0, 0];
            Formatting titleFmt = titleCell.BeginUpdateFormatting();
            titleFmt.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            titleFmt.Font.Size = 14;
            titleFmt.Font.Bold = true;
            titleCell.EndUpdateFormatting(titleFmt);


            // nextRow starts at 1 and is raised before each write, so the first visible field
            // lands in row 2 and row 1 stays blank as a spacer.
            int nextRow = 1;
            for(int c = 0; c < fldLayout.Count; c++)
            {
                FieldModelVM fm = fldLayout[c];
                // Hidden fields are skipped without using a row, so the visible fields follow each
                // other with no gaps.
                if (fm.ISVISIBLE)
                {
                    nextRow++;
                    sourceWS.Cells[nextRow, 0].Value = fm.LABEL;
                    // The field's INFODESCCODE, turned into a string, is the key used to read the
                    // value from the first record of the source content through a dynamic indexer.
                    string valueOrDesc = fm.INFODESCCODE.ToString();
                    sourceWS.Cells[nextRow, 1].Value = ((dynamic)source.SourceContent.Records[0])[valueOrDesc].ToString();
                }
            }
        }


        /// <summary>
        /// Appends a sheet that lists a source's information records, with three optional columns
        /// that appear only when some record's template needs them.
        /// </summary>
        public void BuildSourceInfoRecsWorksheet(Workbook workbook, SOURCEVM source)
        {
            Worksheet irWS;

            irWS = workbook.Worksheets.Add();
            irWS.Name = "Information Records";
            bool showSubjectTitle = false;
            bool showInformant = false;
            bool showAddressee = false;
            // numCol starts at 9, the last index of the nine fixed columns plus Description
            // (indexes 0 to 9), and each optional column below adds one.
            int numCol = 9;

            // A flag, once set, stays set, so a single record with a given template adds that
            // template's columns for every row; a record whose TEMPLATECODE is null or not listed
            // adds none.
            foreach(SourceInfoRecListModelVM ir in source.InfoRecs)
            {
                if(ir.TEMPLATECODE != null)
                {
                    switch((long)ir.TEMPLATECODE)
                    {
                        case Constants.DOC_OBITUARY_TEMPLATECODE:
                        case Constants.MAP_TEMPLATE:
                        case Constants.PHOTO_TEMPLATE:
                        case Constants.VIDEO_TEMPLATE:
                        case Constants.AUDIO_TEMPLATE:
                        case Constants.DOC_NEWSARTICLE_TEMPLATECODE:
                            {
                                showSubjectTitle = true;
                                break;
                            }
                        // Correspondence and interview templates turn on all three optional
                        // columns; for example, one such record raises numCol from 9 to 12.
                        case Constants.CORRESPONDECE_TEMPLATE:
                        case Constants.INTERVIEW_TEMPLATE:
                            {
                                showSubjectTitle = true;
                                showInformant = true;
                                showAddressee = true;
                                break;
                            }
                    }
                }
            }
            if(showSubjectTitle) numCol++;
            if (showInformant) numCol++;
            if (showAddressee) numCol++;

            CellRange crs;
            Formatting fmts;
            // The header styling spans columns 0 to numCol, which is exactly the fixed columns,
            // the enabled optional columns and Description.
            crs = irWS.Range.FromLTRB(0, 0, numCol, 0);
            fmts = crs.BeginUpdateFormatting();
            fmts.Font.Name = "Microsoft Sans Serif";
            fmts.Font.Size = 9;
            fmts.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            fmts.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            fmts.Alignment.WrapText = true;
            fmts.Borders.SetAllBorders(System.Drawing.Color.Black, BorderLineStyle.Medium);
            crs.EndUpdateFormatting(fmts);

            // Rows 1 to 50 are pre-styled for wrapping, top-aligned data; rows below 50 keep the
            // default style.
            crs = irWS.Range.FromLTRB(0, 1, numCol, 50);
            Formatting fmt = crs.BeginUpdateFormatting();
            fmt.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Left;
            fmt.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            fmt.Alignment.WrapText = true;
            crs.EndUpdateFormatting(fmt);

            int column = 0;
            irWS.Columns[column].ColumnWidth = 0.9;
            irWS.Cells[0, column].Value = "Information Record ID";
            column++;
            irWS.Columns[column].ColumnWidth = 1.5;
            irWS.Cells[0, column].Value = "Alternate ID";
            column++;
            irWS.Columns[column].ColumnWidth = 0.5;
            irWS.Cells[0, column].Value = "User Rating";
            column++;
            irWS.Columns[column].ColumnWidth = 1.75;
            irWS.Cells[0, column].Value = "Record Type";
            column++;
            irWS.Columns[column].ColumnWidth = 3.75;
            irWS.Cells[0, column].Value = "Place";
            column++;
            irWS.Columns[column].ColumnWidth = 1.25;
            irWS.Cells[0, column].Value = "Main Event";
            column++;
            irWS.Columns[column].ColumnWidth = 1.5;
            irWS.Cells[0, column].Value = "Document Date";
            column++;
            irWS.Columns[column].ColumnWidth = 0.75;
            irWS.Cells[0, column].Value = "# Subjects";
            column++;
            irWS.Columns[column].ColumnWidth = 2.5;
            irWS.Cells[0, column].Value = "Principal(s)";
            column++;
            // The optional columns sit between Principal(s) and Description, in the order
            // Subject/Title, Informant, Addressee/Interviewer, and each only advances column when
            // its flag is set.
            if(showSubjectTitle)
            {
                irWS.Columns[column].ColumnWidth = 2.5;
                irWS.Cells[0, column].Value = "Subject/Title";
                column++;
            }
            if(showInformant) 
            {
                irWS.Columns[column].ColumnWidth = 1.5;
                irWS.Cells[0, column].Value = "Informant";
                column++;
            }
            if(showAddressee) 
            {
                irWS.Columns[column].ColumnWidth = 1.5;
                irWS.Cells[0, column].Value = "Addressee/Interviewer";
                column++;
            }
            irWS.Columns[column].ColumnWidth = 2;
            irWS.Cells[0, column].Value = "Description";
            column++;


            int nextRow = 1;
            // AddInfoRecs receives the same three flags so that its data columns can match these
            // headers; its return value is added to the starting row 1.
            nextRow += AddInfoRecs(irWS, source.InfoRecs, nextRow, showSubjectTitle, showInformant, showAddressee);
            if (nextRow == 0)
            {
                // The message goes into A1, over the "Information Record ID" header caption.
                irWS.Cells[0,0].Value = "No Information Records were entered for this subject.";
            }
        }


    }
}
