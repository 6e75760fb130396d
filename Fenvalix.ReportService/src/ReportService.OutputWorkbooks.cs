/*
 * Builds DevExpress spreadsheet workbooks for projects, objectives, tasks, sources, repositories,
 * subjects, info records and the rows of a grid control, then hands each workbook on for output.
 * Each record Output method creates a new Workbook and sets inch units inside a
 * BeginUpdate/EndUpdate pair guarded by try/finally. It then calls the worksheet builders in a
 * fixed order, makes the first sheet active and recalculates. After that it runs ExportExcel,
 * SetupWorkbookPrintingSettings and PrintWorkbook in that order, as the RecordOutputOptions flags
 * allow. GetOutputOptions keeps one options object per editor context in the shared
 * WorkbookOutputOptions dictionary. The grid export reads cell values and thumbnail images
 * straight from a GridControl and always goes to Excel.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media;
using Fenvalix.DataService;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using DevExpress.Data;
using DevExpress.XtraReports.UI;
using DevExpress.XtraReports.Parameters;
using DevExpress.Xpf.Editors;
using System.IO;
using System.Linq;
using DevExpress.Spreadsheet;
using DevExpress.Xpf.Grid;
using DevExpress.Utils;
using System.Windows;
using System.Windows.Input;
using System.Windows.Markup;
using DevExpress.XtraReports.Native;
using Fenvalix.Models;
using DevExpress.Pdf;
using Fenvalix.DataAccess;
using System.Runtime.CompilerServices;

namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        /// <summary>
        /// Adds an "External Links" sheet to the workbook, with one header row and one row per link
        /// in subject.Links. The rows follow the order of that collection.
        /// </summary>
        public void BuildSubjectSyncLinksWorksheet(Workbook workbook, SubjectDataModelVM subject)
        {
            // Worksheets.Add appends a new sheet, so this sheet's tab position depends on how many
            // sheets the earlier builders created.
            Worksheet EXTERNALSyncWorksheet = workbook.Worksheets.Add();
            int NextRow = 0;
            EXTERNALSyncWorksheet.Name = "External Links";
            // With no links the sheet holds only this message in A1: no headers, widths or
            // formatting are applied.
            if (subject.Links.Count == 0)
            {
                EXTERNALSyncWorksheet.Cells[0, 0].Value = "No external links for this subject.";
                return;
            }
            //first, set some default cell formats
            CellRange CaptionRange = EXTERNALSyncWorksheet.Range.FromLTRB(0, 0, 6, 0);
            // The caption range spans columns 0 to 6 of row 0, which matches the seven header
            // cells written below.
            Formatting CaptionFormatting = CaptionRange.BeginUpdateFormatting();
            CaptionFormatting.Font.Name = "Microsoft Sans Serif";
            CaptionFormatting.Font.Size = 9;
            CaptionFormatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            CaptionFormatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            CaptionFormatting.Alignment.WrapText = true;
            CaptionFormatting.Borders.SetAllBorders(System.Drawing.Color.Black,
                BorderLineStyle.Medium);
            CaptionRange.EndUpdateFormatting(CaptionFormatting);
            // Content formatting covers rows 1 to 50 only. Link rows past that keep the sheet's
            // default alignment and wrapping.
            CellRange ContentRange = EXTERNALSyncWorksheet.Range.FromLTRB(0, 1, 6, 50);
            Formatting ContentFormatting = ContentRange.BeginUpdateFormatting();
            ContentFormatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Left;
            ContentFormatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            ContentFormatting.Alignment.WrapText = true;
            ContentRange.EndUpdateFormatting(ContentFormatting);

            // i walks the columns left to right, and each header sits in the same column that
            // AddSyncLink fills. With the workbook unit set to inches by the caller, a width of 4d
            // means 4 inches.
            int i = 0;
            EXTERNALSyncWorksheet.Columns[i].ColumnWidth = 4d;
            EXTERNALSyncWorksheet.Cells[0, i].Value = "External File";
            i++;
            EXTERNALSyncWorksheet.Columns[i].ColumnWidth = 1.25d;
            EXTERNALSyncWorksheet.Cells[0, i].Value = "File Type";
            i++;
            EXTERNALSyncWorksheet.Columns[i].ColumnWidth = 1d;
            EXTERNALSyncWorksheet.Cells[0, i].Value = "RIN";
            i++;
            EXTERNALSyncWorksheet.Columns[i].ColumnWidth = 1d;
            EXTERNALSyncWorksheet.Cells[0, i].Value = "User ID / Reference No.";
            i++;
            EXTERNALSyncWorksheet.Columns[i].ColumnWidth = 1d;
            EXTERNALSyncWorksheet.Cells[0, i].Value = "AFN";
            i++;
            EXTERNALSyncWorksheet.Columns[i].ColumnWidth = 1d;
            EXTERNALSyncWorksheet.Cells[0, i].Value = "FSFT ID";
            i++;
            EXTERNALSyncWorksheet.Columns[i].ColumnWidth = 1.25d;
            EXTERNALSyncWorksheet.Cells[0, i].Value = "Last Exported";
            i++;
            // Data starts directly under the header row, at row index 1.
            NextRow = 1;

            foreach (EXTERNALSYNCVM Link in subject.Links)
            {
                AddSyncLink(EXTERNALSyncWorksheet, Link, NextRow, subject.SUBJECT.SUBJECTTYPE);
                NextRow++;
            }
        }

        /// <summary>
        /// Writes one link into row nextRow. Columns 0 to 6 hold the file path, file type, the four
        /// sync IDs and the update date, matching the header order set in
        /// BuildSubjectSyncLinksWorksheet.
        /// </summary>
        private void AddSyncLink(Worksheet worksheet, EXTERNALSYNCVM syncItem, int nextRow, int subjectType)
        {
            worksheet.Cells[nextRow, 0].Value = syncItem.SYNCFILEPATH;
            worksheet.Cells[nextRow, 1].Value = syncItem.ExternalFileType;
            worksheet.Cells[nextRow, 2].Value = syncItem.SYNCID1;
            worksheet.Cells[nextRow, 3].Value = syncItem.SYNCID2;
            worksheet.Cells[nextRow, 4].Value = syncItem.SYNCID3;
            worksheet.Cells[nextRow, 5].Value = syncItem.SYNCID4;
            worksheet.Cells[nextRow, 6].Value = syncItem.UpdatedDate;
        }

        /// <summary>
        /// Lays out a task as a two-column form: a merged title row, then one label/value row for
        /// each visible field of the task-level research layout.
        /// </summary>
        private void BuildTaskWorksheet(Workbook workbook, RESEARCHTASKVM task)
        {
            Worksheet TaskWorksheet;
            // Reuses the first sheet if the workbook already has one, so the task sheet is sheet 0
            // rather than an extra tab.
            if (workbook.Worksheets.Count == 0)
            {
                TaskWorksheet = workbook.Worksheets.Add();
            }
            else
            {
                TaskWorksheet = workbook.Worksheets[0];
            }
            TaskWorksheet.Name = "Research Task";
            // The task-level layout supplies the field order, labels, visibility and the widths
            // used to size the two columns.
            ChangeTrackingCollection<FieldModelVM> fields = _dataService.GetCurrentResearchLayout(ETemplateLevelType.Task).Fields;

            // Both widths start at 200 and only grow to the largest field width. For example,
            // label widths of 150 and 260 give 260, so column 0 becomes 2.6 inches after the
            // divide by 100.
            double LabelWidth = 200d;
            double ControlWidth = 200d;

            //calc columns widths
            foreach (FieldModelVM field in fields)
            {
                ControlWidth = Math.Max(field.CONTROLWIDTH, ControlWidth);
                LabelWidth = Math.Max(field.LABELWIDTH, LabelWidth);
            }

            String Title = task.TITLE;

            //headers
            TaskWorksheet.Columns[0].ColumnWidth = LabelWidth / 100d;
            TaskWorksheet.Columns[1].ColumnWidth = ControlWidth / 100d;
            // The title is merged across the label and value columns of row 0.
            TaskWorksheet.MergeCells(TaskWorksheet.Range.FromLTRB(0, 0, 1, 0));
            TaskWorksheet.Cells[0, 0].Value = Title;
            // The workbook unit is inches, so this gives the title row a height of 0.4 inch.
            TaskWorksheet.Rows[0].RowHeight = .4;
            Formatting columnFormat = TaskWorksheet.Columns[0].BeginUpdateFormatting();
            columnFormat.Alignment.WrapText = true;
            columnFormat.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            TaskWorksheet.Columns[0].EndUpdateFormatting(columnFormat);
            Formatting columnFormat1 = TaskWorksheet.Columns[1].BeginUpdateFormatting();
            columnFormat1.Alignment.WrapText = true;
            columnFormat1.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
            TaskWorksheet.Columns[1].EndUpdateFormatting(columnFormat1);

            // The title cell gets a 14 pt bold font and vertical centring, on top of the top
            // alignment set on column 0.
            Formatting titleFormat = TaskWorksheet.Cells[0, 0].BeginUpdateFormatting();
            titleFormat.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            titleFormat.Font.Size = 14d;
            titleFormat.Font.Bold = true;
            TaskWorksheet.Cells[0, 0].EndUpdateFormatting(titleFormat);

            //HEADER ROWS
            int headerRows = 1;

            // headerRows starts at 1 and is incremented before each write, so the first visible
            // field lands in row index 2 and row 1 stays blank under the title. Hidden fields take
            // no row.
            for (int f = 0; f < fields.Count; f++)
            {
                FieldModelVM field = fields[f];
                if (field.ISVISIBLE)
                {
                    headerRows++;
                    TaskWorksheet.Cells[headerRows, 0].Value = field.LABEL;
                    string fieldName = field.INFODESCCODE.ToString();
                    // Each value is looked up at run time on the first record of the task content,
                    // through a dynamic indexer keyed by the field's INFODESCCODE text.
                    TaskWorksheet.Cells[headerRows, 1].Value = ((dynamic)task.TaskContent.Records[0])[fieldName].ToString();
                }
            }
        }

        /// <summary>
        /// Returns the cached options for this context, or creates, stores and returns new ones.
        /// Repeated calls for the same context therefore share one instance, and changes made to it
        /// persist between calls.
        /// </summary>
        public RecordOutputOptions GetOutputOptions(EEditorContext context)
        {
            if (WorkbookOutputOptions.ContainsKey(context))
            {
                return WorkbookOutputOptions[context];
            }
            else
            {
                RecordOutputOptions option = new RecordOutputOptions(context);
                WorkbookOutputOptions.Add(context, option);
                return option;
            }
        }

        public void OutputProjectWorkbook(PROJECTVM project, DynDataSet objectiveContent, RecordOutputOptions options)
        {
            Workbook projectWorkbook = new Workbook();
            // BeginUpdate batches the worksheet changes. The finally block makes sure EndUpdate
            // runs even if a builder throws.
            projectWorkbook.BeginUpdate();
            try
            {
                // The unit is set before any builder runs, so every width and height the builders
                // set is read as inches.
                projectWorkbook.Unit = DevExpress.Office.DocumentUnit.Inch;
                BuildProjectWorksheet(projectWorkbook, project);
                BuildObjectivesListWorksheet(projectWorkbook, project);
                // Makes the first sheet (the project sheet here) the one shown when the file is
                // opened.
                projectWorkbook.Worksheets.ActiveWorksheet = projectWorkbook.Worksheets[0];
            }
            finally
            {
                projectWorkbook.EndUpdate();
            }
            // Calculate runs after EndUpdate so that any formulas reflect the finished content
            // before export or printing.
            projectWorkbook.Calculate();

            if (options.ExportToExcel)
            {
                ExportExcel(projectWorkbook, true);
            }

            // Print settings are applied after the Excel export and before printing.
            SetupWorkbookPrintingSettings(projectWorkbook, options);

            if (options.OutputToPrinter)
            {
                PrintWorkbook(projectWorkbook);
            }
        }

        /// <summary>
        /// Builds the objective sheet followed by the task-list sheet, then follows the same
        /// export, print setup and print sequence as the project output.
        /// </summary>
        public void OutputObjectiveWorkbook(RESEARCHOBJECTIVEVM objective, DynDataSet taskContent, RecordOutputOptions options)
        {
            Workbook objectiveWorkbook = new Workbook();
            objectiveWorkbook.BeginUpdate();
            try
            {
                objectiveWorkbook.Unit = DevExpress.Office.DocumentUnit.Inch;
                BuildObjectiveWorksheet(objectiveWorkbook, objective);
                BuildTasksListWorksheet(objectiveWorkbook, objective);
                objectiveWorkbook.Worksheets.ActiveWorksheet = objectiveWorkbook.Worksheets[0];
            }
            finally
            {
                objectiveWorkbook.EndUpdate();
            }
            objectiveWorkbook.Calculate();

            if (options.ExportToExcel)
            {
                ExportExcel(objectiveWorkbook, true);
            }

            SetupWorkbookPrintingSettings(objectiveWorkbook, options);

            if (options.OutputToPrinter)
            {
                PrintWorkbook(objectiveWorkbook);
            }
        }

        /// <summary>
        /// Produces a single-sheet workbook from BuildTaskWorksheet. That builder reuses or adds
        /// sheet 0, so Worksheets[0] below is the task sheet.
        /// </summary>
        public void OutputTaskWorkbook(RESEARCHTASKVM task, RecordOutputOptions options)
        {
            Workbook taskWorkbook = new Workbook();
            taskWorkbook.BeginUpdate();
            try
            {
                taskWorkbook.Unit = DevExpress.Office.DocumentUnit.Inch;
                BuildTaskWorksheet(taskWorkbook, task);
                taskWorkbook.Worksheets.ActiveWorksheet = taskWorkbook.Worksheets[0];
            }
            finally
            {
                taskWorkbook.EndUpdate();
            }
            taskWorkbook.Calculate();

            if (options.ExportToExcel)
            {
                ExportExcel(taskWorkbook, true);
            }

            SetupWorkbookPrintingSettings(taskWorkbook, options);

            if (options.OutputToPrinter)
            {
                PrintWorkbook(taskWorkbook);
            }
        }


        /// <summary>
        /// Builds the source, repository, source info-record, optional media-link and sync-link
        /// sheets in that tab order.
        /// </summary>
        public void OutputSourceWorkbook(SOURCEVM source, RecordOutputOptions options)
        {
            Workbook sourceWorkbook = new Workbook();
            sourceWorkbook.BeginUpdate();
            try
            {
                sourceWorkbook.Unit = DevExpress.Office.DocumentUnit.Inch;
                BuildSourceWorksheet(sourceWorkbook, source);
                BuildRepositoryWorksheet(sourceWorkbook, source.Repository);
                BuildSourceInfoRecsWorksheet(sourceWorkbook, source);

                // The media-links sheet is added only when the source has at least one media link,
                // so later sheets move one tab to the left when there are none.
                if (source.SourceMediaLinks.Count > 0)
                {
                    BuildSourceMediaLinksWorksheet(sourceWorkbook, source);
                }
                // Sync links are selected by the source's ID together with ESyncType.Source.
                BuildSyncLinksWorksheet(sourceWorkbook, source.SOURCEID, ESyncType.Source);

                sourceWorkbook.Worksheets.ActiveWorksheet = sourceWorkbook.Worksheets[0];
            }
            finally
            {
                sourceWorkbook.EndUpdate();
            }
            sourceWorkbook.Calculate();

            if (options.ExportToExcel)
            {
                ExportExcel(sourceWorkbook, true);
            }

            SetupWorkbookPrintingSettings(sourceWorkbook, options);

            if (options.OutputToPrinter)
            {
                PrintWorkbook(sourceWorkbook);
            }
        }

        /// <summary>
        /// Builds the repository sheet and its sync-link sheet, which is keyed by REPOSITORYID and
        /// ESyncType.Repository.
        /// </summary>
        public void OutputRepositoryWorkbook(REPOSITORYVM repository, RecordOutputOptions options)
        {
            Workbook repositoryWorkbook = new Workbook();
            repositoryWorkbook.BeginUpdate();
            try
            {
                repositoryWorkbook.Unit = DevExpress.Office.DocumentUnit.Inch;
                BuildRepositoryWorksheet(repositoryWorkbook, repository);
                BuildSyncLinksWorksheet(repositoryWorkbook, repository.REPOSITORYID, ESyncType.Repository);

                repositoryWorkbook.Worksheets.ActiveWorksheet = repositoryWorkbook.Worksheets[0];
            }
            finally
            {
                repositoryWorkbook.EndUpdate();
            }
            repositoryWorkbook.Calculate();

            if (options.ExportToExcel)
            {
                ExportExcel(repositoryWorkbook, true);
            }

            SetupWorkbookPrintingSettings(repositoryWorkbook, options);

            if (options.OutputToPrinter)
            {
                PrintWorkbook(repositoryWorkbook);
            }
        }

        /// <summary>
        /// The five subject builders run in this order, which also sets the tab order. The
        /// external-links sheet comes last.
        /// </summary>
        public void OutputSubjectWorkbook(SubjectDataModelVM subject, DynDataSet sortedDocsContent, RecordOutputOptions options)
        {
            Workbook subjectWorkbook = new Workbook();
            subjectWorkbook.BeginUpdate();
            try
            {
                subjectWorkbook.Unit = DevExpress.Office.DocumentUnit.Inch;
                BuildSubjectWorksheet(subjectWorkbook, subject);
                BuildSubjectEventsWorksheet(subjectWorkbook, subject);
                BuildSubjectFamiliesWorksheet(subjectWorkbook, subject);
                BuildSubjectInfoRecsWorksheet(subjectWorkbook, subject);
                BuildSubjectSyncLinksWorksheet(subjectWorkbook, subject);
                subjectWorkbook.Worksheets.ActiveWorksheet = subjectWorkbook.Worksheets[0];
            }
            finally
            {
                subjectWorkbook.EndUpdate();
            }
            subjectWorkbook.Calculate();

            if (options.ExportToExcel)
            {
                ExportExcel(subjectWorkbook, true);
            }

            SetupWorkbookPrintingSettings(subjectWorkbook, options);

            if (options.OutputToPrinter)
            {
                PrintWorkbook(subjectWorkbook);
            }
        }

        public void OutputInfoRecWorkbook(DocumentDataModelVM infoRec, DynDataSet detailContent, TEMPLATEVM template, RecordOutputOptions options)
        {
            Workbook infoRecWorkbook = new Workbook();
            // Both layouts are read before the update starts. headerPage is also passed to
            // BuildPdf after the workbook is finished.
            FieldPagesSetModelVM pages = _dataService.GetCurrentDetailsLayout();
            FieldSetModelVM headerPage = _dataService.GetCurrentCommonLayout();

            infoRecWorkbook.BeginUpdate();
            try
            {
                infoRecWorkbook.Unit = DevExpress.Office.DocumentUnit.Inch;
                BuildCommonWorksheet(infoRecWorkbook, infoRec, template, headerPage);
                // Form templates are laid out from the first page of the details layout. Any other
                // format type is written as a grid using the template's band headers.
                if (template.FORMATTYPE == (long)ETemplateFormatType.Form)
                {
                    // The details layout is fetched again here, replacing the value read above
                    // before its first page is used.
                    pages = _dataService.GetCurrentDetailsLayout();
                    BuildWorkbookFromDocDetailsForm(infoRecWorkbook, detailContent, pages.Pages[0]);
                }
                else
                {
                    BuildWorkbookFromDocDetailsGrid(infoRecWorkbook, detailContent, template.BANDHEADERS);
                }


                // Each of the following sheets is added only when its collection has entries, so
                // the tab count varies from record to record.
                if (infoRec.Events.Count > 0)
                {
                    BuildEventsWorksheet(infoRecWorkbook, infoRec);
                }
                if (infoRec.Families.Count > 0)
                {
                    BuildFamiliesWorksheet(infoRecWorkbook, infoRec);
                }
                if (infoRec.MediaLinks.Count > 0)
                {
                    BuildInfoRecMediaLinksWorksheet(infoRecWorkbook, infoRec);
                }
                // The source sheet needs both a linked source and that source's content to be
                // present.
                if (infoRec.SOURCE != null && infoRec.SOURCE.SourceContent != null)
                {
                    BuildInfoRecSourceWorksheet(infoRecWorkbook, infoRec);
                }

                infoRecWorkbook.Worksheets.ActiveWorksheet = infoRecWorkbook.Worksheets[0];
            }
            finally
            {
                infoRecWorkbook.EndUpdate();
            }
            infoRecWorkbook.Calculate();

            if (options.ExportToExcel)
            {
                ExportExcel(infoRecWorkbook, true);
            }

            SetupWorkbookPrintingSettings(infoRecWorkbook, options);

            if (options.OutputToPrinter)
            {
                PrintWorkbook(infoRecWorkbook);
            }

            // The PDF is built from the record, template and header layout, not from the workbook
            // built above. It comes after the Excel and print outputs.
            if (options.ExportToPdf)
            {
                BuildPdf(infoRec, template, headerPage, options);
            }
        }

        /// <summary>
        /// Copies the visible columns of a grid into a single sheet, either for the selected rows
        /// or for every visible row. Thumbnail cells are placed as pictures, and the workbook then
        /// goes to Excel export.
        /// </summary>
        public void OutputMainGridWorkbook(GridControl grid, bool selectedOnly, bool inclThumbnails, string sheetTitle)
        {
            int rowCount = 0;
            // With selectedOnly the row count is the number of selected items; otherwise it is the
            // grid's visible row count.
            if (selectedOnly)
            {
                rowCount = grid.SelectedItems.Count;
            }
            else
            {
                rowCount = grid.VisibleRowCount;
            }
            // With no rows to copy, no workbook is built and nothing is exported.
            if (rowCount == 0)
            {
                return;
            }

            Workbook gridWorkbook = new Workbook();
            gridWorkbook.BeginUpdate();
            try
            {
                gridWorkbook.Unit = DevExpress.Office.DocumentUnit.Inch;
                Worksheet gridWorksheet;
                if (gridWorkbook.Worksheets.Count == 0)
                {
                    gridWorksheet = gridWorkbook.Worksheets.Add();
                }
                else
                {
                    gridWorksheet = gridWorkbook.Worksheets[0];
                }
                gridWorksheet.Name = sheetTitle;
                int visColCount = 0;
                // visColCount sets the width of the caption and content ranges and of the AutoFit
                // and width-cap loops. It counts visible columns even when their header caption is
                // null.
                foreach (GridColumn col in grid.Columns)
                {
                    if (col.Visible)
                    {
                        visColCount++;
                    }
                }
                //first, set some default cell formats
                CellRange CaptionRange = gridWorksheet.Range.FromLTRB(0, 0, visColCount - 1, 0);
                // Caption formatting covers columns 0 to visColCount - 1 of row 0, for example
                // A1:E1 for five visible columns.
                Formatting CaptionFormatting = CaptionRange.BeginUpdateFormatting();
                CaptionFormatting.Font.Name = "Microsoft Sans Serif";
                CaptionFormatting.Font.Size = 9;
                CaptionFormatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
                CaptionFormatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
                CaptionFormatting.Alignment.WrapText = true;
                CaptionFormatting.Borders.SetAllBorders(System.Drawing.Color.Black,
                    BorderLineStyle.Medium);
                CaptionRange.EndUpdateFormatting(CaptionFormatting);
                // The content range covers rows 1 to rowCount, so it holds exactly one sheet row
                // for each exported grid row.
                CellRange ContentRange = gridWorksheet.Range.FromLTRB(0, 1, visColCount - 1, rowCount);
                Formatting ContentFormatting = ContentRange.BeginUpdateFormatting();
                ContentFormatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
                ContentRange.EndUpdateFormatting(ContentFormatting);

                //get headers for visible columns only
                int currColumn = 0;
                int nextRow = 1;
                double thumbnailWidth = 0;

                int thumbCol = -1;
                foreach (GridColumn col in grid.Columns) 
                {
                    if (col.Visible)
                    {
                        if (col.HeaderCaption != null)
                        {
                            // The sheet column is the column's on-screen position
                            // (ActualVisibleIndex), so the sheet follows the grid's display order
                            // and not the order of the Columns collection.
                            currColumn = col.ActualVisibleIndex;
                            double cWidth = col.Width.Value;
                            // Only pixel widths are carried over. Any other unit type falls back
                            // to 150, which the divide by 100 turns into 1.5 inches; a 250-pixel
                            // column becomes 2.5 inches.
                            if (col.Width.UnitType != GridColumnUnitType.Pixel)
                            {
                                cWidth = 150; //default;
                            }
                            gridWorksheet.Columns[currColumn].ColumnWidth = cWidth / 100;
                            gridWorksheet.Cells[0, currColumn].Value = col.HeaderCaption.ToString();
                            // The thumbnail column's index is recorded so that its width can be
                            // set after AutoFit.
                            if (col.FieldName == "RowData.Row.THUMBNAIL")
                            {
                                thumbCol = currColumn;
                            }
                            currColumn++;
                        }
                    }
                }

                //now read in values
                currColumn = 0;
                // Row handles come either from the grid's selection or by mapping each visible
                // index from 0 to rowCount - 1 to its handle.
                List<int> Rows = new List<int>();
                if (selectedOnly)
                {
                    Rows = grid.GetSelectedRowHandles().ToList();
                }
                else 
                {
                    for(int r = 0; r < rowCount; r++)
                    {
                        Rows.Add(grid.GetRowHandleByVisibleIndex(r));
                    }
                }
                foreach (int row in Rows)
                {
                    foreach (GridColumn col in grid.Columns)
                    {
                        if (col.Visible)
                        {
                            if (col.HeaderCaption != null)
                            {
                                currColumn = col.ActualVisibleIndex;
                                // GetCellValue reads the value through the row handle, so grouping
                                // or sorting in the grid does not change which record a row gets.
                                var cellvalue = grid.GetCellValue(row, col);
                                if (col.FieldName == "RowData.Row.THUMBNAIL" && cellvalue != null)
                                {
                                    // The thumbnail bytes are first decoded into an Image only to
                                    // read its pixel height.
                                    System.IO.Stream inputStream = new System.IO.MemoryStream(cellvalue as byte[]);
                                    System.Drawing.Image tn1 = System.Drawing.Image.FromStream(inputStream);
                                    double tnHeight = tn1.Height;
                                    thumbnailWidth = col.Width.Value;
                                    tn1.Dispose();

                                    if (tnHeight > 0)
                                    {
                                        // Pixel height is turned into inches at 96 per inch, with
                                        // a minimum of 1 inch. For example, 144 px gives a
                                        // 1.5-inch row, and 64 px gives 1 inch.
                                        gridWorksheet.Rows[nextRow].Height = Math.Max((tnHeight / 96.0), 1.0);
                                    }
                                    // Image.FromStream has read the stream, so it is rewound
                                    // before the same bytes are passed to the spreadsheet image
                                    // source.
                                    inputStream.Position = 0;

                                    var cImage = DevExpress.Spreadsheet.SpreadsheetImageSource.FromStream(inputStream);
                                    // The picture is anchored to the single cell at this row and
                                    // column.
                                    gridWorksheet.Pictures.AddPicture(cImage, gridWorksheet.Range.FromLTRB(currColumn, nextRow, currColumn, nextRow), true);
                                    currColumn++;
                                }
                                else if (cellvalue != null)
                                {
                                    // CellValue.FromObject converts the grid value into a
                                    // spreadsheet value, so numbers and dates stay typed instead
                                    // of becoming text.
                                    gridWorksheet.Cells[nextRow, currColumn].Value =  CellValue.FromObject(cellvalue);
                                    currColumn++;
                                }
                                else
                                {
                                    currColumn++;
                                }
                            }
                        }
                    }
                    nextRow++;
                    currColumn = 0;
                }

                // AutoFit runs first, then the thumbnail column is given a fixed width, because
                // text-based fitting would not allow for the picture.
                gridWorksheet.Columns.AutoFit(0, visColCount - 1);
                if (thumbCol > -1)
                {//manually resize
                    // The width is the grid column's pixel width at 96 per inch, with a minimum of
                    // 1 inch; for example, 120 px gives 1.25 inches. It uses the width recorded
                    // from the last thumbnail placed.
                    gridWorksheet.Columns[thumbCol].Width = Math.Max(thumbnailWidth / 96.0, 1.0);
                }

                for (int i = 0; i < visColCount; i++)
                {
                    // Any column wider than 3 inches after fitting is capped at 3, and its text
                    // wraps, aligned top-left, so long values grow the row height instead of the
                    // column width.
                    if (gridWorksheet.Columns[i].Width > 3)
                    {
                        gridWorksheet.Columns[i].Width = 3;
                        Column thiscolumn = gridWorksheet.Columns[i];
                        Formatting thisFormatting = thiscolumn.BeginUpdateFormatting();
                        thisFormatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Left;
                        thisFormatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
                        thisFormatting.Alignment.WrapText = true;
                        thiscolumn.EndUpdateFormatting(thisFormatting);
                    }

                }

                gridWorkbook.Worksheets.ActiveWorksheet = gridWorkbook.Worksheets[0];
            }
            finally
            {
                gridWorkbook.EndUpdate();
            }
            gridWorkbook.Calculate();
            // The override cursor is cleared before the export begins.
            Mouse.OverrideCursor = null;
            // Grid output goes straight to Excel export, with no print settings or printing step.
            ExportExcel(gridWorkbook, true);
        }

    }
}
