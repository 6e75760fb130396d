/*
 * Lays out record fields as labelled form lines on PDF graphics, and builds and prepares
 * spreadsheet workbooks for project output and printing. On the PDF side, BuildCommonSection
 * groups the visible common-layout fields by row and passes each group to DrawRowFields.
 * DrawRowFields first calls PrepareRowFields to fix widths, wrapping and anchors, then hands each
 * field to DrawTextField or DrawCheckboxField, which read the values that step stored. Fonts,
 * brushes, spacing, Dpi and _dataService come from instance state. On the spreadsheet side,
 * BuildProjectWorksheet fills the first sheet with a title and label/value rows,
 * SetupWorkbookPrintingSettings sets the print area, paper and scaling of each sheet against the
 * default printer, and PrintWorkbook sends the workbook to print.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Documents;
using DevExpress.Pdf;
using Fenvalix.Common;
using Fenvalix.Models;
using DevExpress.Spreadsheet;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;


namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        #region methods
        #region common
        #region wrappers
        /// <summary>
        /// Draws the visible common-layout fields from top to bottom, one layout row at a time,
        /// starting at origin (0, 0) of the given graphics.
        /// </summary>
        void BuildCommonSection(DocumentDataModelVM infoRec, TEMPLATEVM template, FieldSetModelVM CommonFieldSet, PdfGraphics graph, bool isLandscape)
        {
            var Record = infoRec.CommonContent;

            var fields = _dataService.GetCurrentCommonLayout().Fields;

            double maxFieldWidth = 200;
            double maxLabelWidth = 200;

            // calculate the max field/label widths
            foreach (var field in fields)
            {
                maxFieldWidth = Math.Max(field.CONTROLWIDTH, maxFieldWidth);
                maxLabelWidth = Math.Max(field.LABELWIDTH, maxLabelWidth);
            }

            float XOrigin = 0;
            float YOrigin = 0;

            var fieldsRow = new List<FormField>();
            var comFormFields = new List<FormField>();

            Dictionary<int, int> counts = new Dictionary<int, int>();

            // create the FormField represenations
            for (int nField = 0; nField < fields.Count; nField++)
            {
                var field = fields[nField];

                if (field.ISVISIBLE)
                {
                    // Field values come only from the first record of the common content, looked
                    // up by the field's INFODESCCODE as a string key through a dynamic indexer and
                    // turned into text.
                    var formField = new Fenvalix.ReportService.FormField(
                        0,
                        field.YPOSITION,
                        ((dynamic)Record.Records[0])[field.INFODESCCODE.ToString()].ToString(),
                        field.HEADERLABEL.Trim(),
                        (EReportPriority)field.REPORTINGPRIORITY,
                        field.REPORTINGLABEL);

                    formField.Column = field.XPOSITION;
                    // Every field is capped at 150 units wide whatever the layout width says, so
                    // longer text wraps to more lines in PrepareRowFields.
                    formField.MaxWidth = 150;
                    formField.TextFont = this._TextFont;
                    formField.LabelFont = this._LabelFont;
                    formField.TextBrush = this._TextBrush;
                    formField.LabelBrush = this._LabelBrush;

                    // Only one trailing colon is removed, so "Status:" is drawn as "Status" under
                    // its underline.
                    if (formField.Label.EndsWith(":"))
                    {
                        formField.Label = formField.Label.Substring(0, formField.Label.Length - 1);
                    }

                    comFormFields.Add(formField);

                    // The tally is keyed by the field's Row; only its keys are used later, so each
                    // distinct row is drawn once.
                    if (!counts.ContainsKey(formField.Row))
                    {
                        counts.Add(formField.Row, 0);
                    }
                    counts[formField.Row]++;
                }
            }

            // Landscape pages get 800 units of line width and portrait pages 600, and rows wider
            // than this wrap onto further draw rows.
            float lineWidth = isLandscape == true ? 800f : 600f;

            // draw the form fields
            foreach (var rowCount in counts)
            {
                var row = rowCount.Key;

                // Fields keep their order from the layout list, which is the left-to-right order
                // in which PrepareRowFields places them.
                foreach (var comFormField in comFormFields)
                {
                    if (comFormField.Row == row)
                    {
                        fieldsRow.Add(comFormField);
                    }
                }

                // The returned value is the height of the whole row block, including any wrapped
                // draw rows, so adding it moves the next row below. For example, two blocks of 40
                // and 55 put the third row at 95.
                var newYOrigin = DrawRowFields(fieldsRow, XOrigin, YOrigin, graph, lineWidth, _HorizontalSpacing, _VerticalSpacing);
                YOrigin += newYOrigin;

                // The shared list is emptied so the next row does not also redraw this row's
                // fields.
                fieldsRow.Clear();
            }
        }
        #endregion
        #endregion

        #region utilities
        /// <summary>
        /// Places fields left to right, wrapping onto a new draw row when the running width passes
        /// maxLineWidth. It sets each field's FieldWidth, heights, DrawRow and anchors and returns
        /// the block's total height. YAnchor marks the bottom of the text box, so fields in one
        /// draw row share a bottom edge. For example, text heights of 20 and 30 give a row height
        /// of 30, and the shorter field is drawn 10 units lower.
        /// </summary>
        float PrepareRowFields(List<FormField> formFields, PdfGraphics graph, float maxLineWidth, float horizSpacing, float vertSpacing)
        {
            float rowHeight = 0;
            float labelAnchor = 0;
            float curLineWidth = 0;

            float yAnchor = 0;

            int drawRow = 1;

            for(int nField = 0; nField < formFields.Count; nField++)
            {
                var formField = formFields[nField];

                var formFieldSize = graph.MeasureString(formField.Text, formField.TextFont, PdfStringFormat.GenericTypographic, Dpi, Dpi);
                var formLabelSize = graph.MeasureString(formField.Label, formField.LabelFont, PdfStringFormat.GenericTypographic, Dpi, Dpi);

                // get the field width, don't let it exceed the MaxWidth
                float fieldWidth = Math.Min(Math.Max(formFieldSize.Width, formLabelSize.Width) + 5, formField.MaxWidth);

                // With this clamp, a field that starts a draw row always fits, so the wrap test
                // below can fire only for the second or a later field in a draw row.
                if (fieldWidth + horizSpacing > maxLineWidth)
                {
                    fieldWidth = maxLineWidth - horizSpacing;
                }

                int chars, lines;

                // Measuring again inside the chosen width gives the wrapped height, up to 500 for
                // text and 100 for the label. The extra 1 keeps a gap before the underline.
                var actualFormFieldSize = graph.MeasureString(formField.Text, formField.TextFont, new SizeF(fieldWidth, 500), PdfStringFormat.GenericTypographic, Dpi, Dpi, out chars, out lines);
                var actualFormLabelSize = graph.MeasureString(formField.Label, formField.LabelFont, new SizeF(fieldWidth, 100), PdfStringFormat.GenericTypographic, Dpi, Dpi, out chars, out lines);

                formField.TextBoxHeight = actualFormFieldSize.Height + 1;
                formField.LabelHeight = actualFormLabelSize.Height + 1;

                formField.FieldWidth = fieldWidth;

                formField.DrawRow = drawRow;

                formField.YAnchor = yAnchor;
                if (nField > 0)
                {
                    // Each field starts right after the previous one plus the spacing. After a
                    // wrap, the previous field sits at 0, so this chains from the new line start.
                    formField.XAnchor = formFields[nField - 1].XAnchor + formFields[nField - 1].FieldWidth + horizSpacing;
                }
                else
                {
                    formField.XAnchor = 0;
                }

                curLineWidth += fieldWidth + horizSpacing;

                // Example with maxLineWidth 600, spacing 10 and fields of 150: the running widths
                // are 160, 320, 480 and then 640, so the fourth field wraps.
                if (curLineWidth > maxLineWidth)
                {
                    // The new draw row starts below the tallest text and label of the finished
                    // row, plus the vertical spacing and 1.
                    yAnchor = yAnchor + rowHeight + labelAnchor + vertSpacing + 1;

                    drawRow++;

                    formField.DrawRow = drawRow;
                    formField.YAnchor = yAnchor;
                    formField.XAnchor = 0;

                    // The finished row's fields were given its top anchor, so they are moved down
                    // by its final text height plus 1 to become bottom anchors.
                    for (int nRowField = 0; nRowField < nField; nRowField++)
                    {
                        if (formFields[nRowField].DrawRow == formField.DrawRow - 1)
                        {
                            formFields[nRowField].YAnchor += rowHeight + 1;
                        }
                    }

                    // The running width restarts with the moved field.
                    curLineWidth = fieldWidth + horizSpacing;

                    rowHeight = 0;
                    labelAnchor = 0;
                }

                // These maxima include every field placed in the current draw row.
                rowHeight = Math.Max(rowHeight, formField.TextBoxHeight);
                labelAnchor = Math.Max(labelAnchor, formField.LabelHeight);
            }

            // The last draw row never triggers the wrap shift, so its fields get their text height
            // added here instead.
            foreach(var formField in formFields)
            {
                if(formField.DrawRow == drawRow)
                {
                    formField.YAnchor += rowHeight;
                }
            }

            // The height is measured from the block's top, so the caller adds it to its running Y.
            // An empty list returns only vertSpacing.
            var newYOrigin = yAnchor + rowHeight + labelAnchor + vertSpacing ;

            return newYOrigin;
        }

        /// <summary>
        /// Must run PrepareRowFields before drawing, because the draw helpers read the widths,
        /// heights and anchors it stores. Subtracting TextBoxHeight turns the bottom anchor into
        /// the top edge of the text.
        /// </summary>
        float DrawRowFields(List<FormField> fieldsRow, float XOrigin, float YOrigin, PdfGraphics graph, float maxLineWidth, float horizSpacing, float vertSpacing)
        {
            float x = XOrigin;
            float y = YOrigin;

            var newYOrigin = PrepareRowFields(fieldsRow, graph, maxLineWidth, horizSpacing, vertSpacing);

            foreach (var formField in fieldsRow)
            {
                formField.X = x + formField.XAnchor;
                formField.Y = y + formField.YAnchor - formField.TextBoxHeight;

                switch (formField.InfoValueType)
                {
                    case EInfoValueType.LookupIndex:
                    case EInfoValueType.PersonOrganizationList:
                    // The string-like types set Checked before drawing, though DrawTextField does
                    // not read it. Date and any unlisted type draw the same way without setting
                    // it.
                    case EInfoValueType.String:
                        {
                            formField.Checked = true;
                            DrawTextField(formField, graph);
                        }
                        break;
                    case EInfoValueType.Date:
                        {
                            DrawTextField(formField, graph);
                        }
                        break;
                    case EInfoValueType.Boolean:
                        // Boolean fields are drawn as a check image instead of their text.
                        DrawCheckboxField(formField, graph);
                        break;
                    default:
                        DrawTextField(formField, graph);
                        break;
                }
            }

            return newYOrigin;
        }

        /// <summary>
        /// Draws the text inside its field-width box, an underline 1 unit below it and the label 2
        /// units below the text box, in a box of LabelHeight.
        /// </summary>
        void DrawTextField(FormField formField, PdfGraphics graph)
        {
            var r = new RectangleF(formField.X, formField.Y, formField.FieldWidth, formField.TextBoxHeight);
            graph.DrawString(formField.Text, formField.TextFont, formField.TextBrush, r);

            graph.DrawLine(new Pen(formField.TextBrush), formField.X, formField.Y + formField.TextBoxHeight + 1, formField.X + formField.FieldWidth, formField.Y + formField.TextBoxHeight + 1);

            var r2 = new RectangleF(formField.X, formField.Y + formField.TextBoxHeight + 2, formField.FieldWidth, formField.LabelHeight);
            graph.DrawString(formField.Label, formField.LabelFont, formField.LabelBrush, r2);
        }

        /// <summary>
        /// The 24×24 check image is centred across the field width. It is drawn only when Checked
        /// is true, so a null counts as unchecked.
        /// </summary>
        void DrawCheckboxField(FormField formField, PdfGraphics graph)
        {
            var r1 = new RectangleF(formField.X + formField.FieldWidth / 2.0f - 12, formField.Y, 24, 24);

            if (formField.Checked.GetValueOrDefault())
            {
                var image = GetSvgCollection().GetImage("check_2");
                graph.DrawImage(image, r1);
            }

            graph.DrawLine(new Pen(formField.TextBrush), formField.X, formField.Y + formField.TextBoxHeight, formField.X + formField.FieldWidth, formField.Y + formField.TextBoxHeight);

            var r2 = new RectangleF(formField.X, formField.Y + formField.TextBoxHeight + 1, formField.FieldWidth, formField.TextBoxHeight);
            // The label is drawn at a point rather than in a box, so it is not wrapped to the
            // field width.
            graph.DrawString(formField.Label, formField.LabelFont, formField.LabelBrush, formField.X, formField.Y + formField.TextBoxHeight + 1);
        }
        #endregion
        #region worksheet
        #region records
        void PrintWorkbook(Workbook workbook)
        {
            workbook.Print();
        }

        /// <summary>
        /// For each worksheet, sets the print area to the used range and the paper to the default
        /// printer's paper kind. It then compares the sheet's column widths plus margins with the
        /// printable width of that paper to choose landscape and fit-to-width scaling.
        /// </summary>
        void SetupWorkbookPrintingSettings(Workbook workbook, RecordOutputOptions options)
        {
            System.Drawing.Printing.PrinterSettings printerSettings = new System.Drawing.Printing.PrinterSettings();
            // With no printer installed there is no paper to fit the sheets to; unless printing was asked for, the
            // output goes on without the page set-up.
            if (!printerSettings.IsValid && !options.OutputToPrinter)
            {
                return;
            }
            System.Drawing.Printing.PaperKind kind = (System.Drawing.Printing.PaperKind)printerSettings.DefaultPageSettings.PaperSize.RawKind;
            bool bFitToPage = options.FitToPage;
            System.Drawing.Printing.PaperSize paperSize = null;

            // Looks up the full PaperSize entry that matches the default paper's RawKind, because
            // its dimensions are needed below.
            foreach (System.Drawing.Printing.PaperSize tPaperSize in printerSettings.PaperSizes)
            {
                if (tPaperSize.RawKind == (int)kind)
                {
                    paperSize = tPaperSize;
                    break;
                }
            }

            int count = workbook.Worksheets.Count;
            double[] worksheetsWidth = new double[count];

            for (int iW = 0; iW < count; iW++)
            {
                Worksheet worksheet = workbook.Worksheets[iW];
                string range = worksheet.GetUsedRange().GetReferenceA1();
                // Column widths are summed from column 0 for as many columns as the used range
                // has.
                for (int col = 0; col < worksheet.GetUsedRange().ColumnCount; col++)
                {
                    worksheetsWidth[iW] += worksheet.Columns[col].Width;
                }

                // "_xlnm.Print_Area" is the spreadsheet built-in name for a sheet's print area,
                // set here to the used range.
                string defName = $"_xlnm.Print_Area";
                worksheet.DefinedNames.Add(defName, $"{worksheet.Name}!{range}");

                worksheet.ActiveView.PaperKind = (DevExpress.Drawing.Printing.DXPaperKind)kind;

                worksheetsWidth[iW] += worksheet.ActiveView.Margins.Left + worksheet.ActiveView.Margins.Right;

                double paperSizeWidth = paperSize.Width;

                // The longer side of the paper is taken as the width, since each sheet is printed
                // in landscape.
                if (paperSize.Height > paperSizeWidth)
                {
                    paperSizeWidth = paperSize.Height;
                }

                paperSizeWidth -= printerSettings.DefaultPageSettings.Margins.Right + printerSettings.DefaultPageSettings.Margins.Left;

                // PaperSize and printer margins are in hundredths of an inch, so this gives
                // inches. For example, (1100 − 100 − 100) / 100 = 9.
                paperSizeWidth = paperSizeWidth / 100;

                double needPages = worksheetsWidth[iW] / paperSizeWidth;

                if (needPages < 1)
                {
                    worksheet.PrintOptions.FitToPage = false;
                    worksheet.ActiveView.Orientation = PageOrientation.Landscape;
                }
                else
                {
                    worksheet.PrintOptions.FitToPage = true;
                    // Without FitToPage, the page count across is rounded, with halves going down:
                    // 1.67 gives 2, 2.5 gives 2 and 2.7 gives 3. A FitToHeight of 0 sets no fixed
                    // page count down the sheet.
                    worksheet.PrintOptions.FitToWidth = bFitToPage ? 1 : (int)Math.Ceiling(needPages - 0.5);
                    worksheet.PrintOptions.FitToHeight = 0;

                    worksheet.ActiveView.Orientation = PageOrientation.Landscape;
                }

            }
        }
        #endregion
        #region projects
        /// <summary>
        /// Writes the project into the first worksheet, adding one if the workbook has none. The
        /// title goes in a merged cell across the top, and each visible field of the project
        /// research layout gets a label/value row.
        /// </summary>
        void BuildProjectWorksheet(Workbook workbook, PROJECTVM project)
        {
            Worksheet worksheet;

            if (workbook.Worksheets.Count == 0)
            {
                worksheet = workbook.Worksheets.Add();
            }
            else
            {
                worksheet = workbook.Worksheets[0];
            }

            worksheet.Name = "Project";

            var fields = _dataService.GetCurrentResearchLayout(ETemplateLevelType.Project).Fields;

            // The widths start at 300 for values and 200 for labels and grow to the widest width
            // in the layout. Dividing by 100 gives the column widths.
            double maxFieldWidth = 300;
            double maxLabelWidth = 200;

            // calculate the max field/label widths
            foreach (var field in fields)
            {
                maxFieldWidth = Math.Max(field.CONTROLWIDTH, maxFieldWidth);
                maxLabelWidth = Math.Max(field.LABELWIDTH, maxLabelWidth);
            }

            var title = project.TITLE;

            // left label column
            worksheet.Columns[0].ColumnWidth = maxLabelWidth / 100;

            // right value column
            worksheet.Columns[1].ColumnWidth = maxFieldWidth / 100;

            // Merges the two cells of row 0 so the title spans both columns.
            worksheet.MergeCells(worksheet.Range.FromLTRB(0, 0, 1, 0));

            worksheet.Cells[0, 0].Value = title;
            worksheet.Rows[0].RowHeight = 0.4;

            var leftColStyle = worksheet.Columns[0].BeginUpdateFormatting();
            leftColStyle.Alignment.WrapText = true;
            leftColStyle.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Top;
            worksheet.Columns[0].EndUpdateFormatting(leftColStyle);

            var rightColStyle = worksheet.Columns[1].BeginUpdateFormatting();
            rightColStyle.Alignment.WrapText = true;
            rightColStyle.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Top;
            worksheet.Columns[1].EndUpdateFormatting(rightColStyle);

            var titleCell = worksheet.Cells[0, 0];
            var titleCellStyle = titleCell.BeginUpdateFormatting();
            titleCellStyle.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
            titleCellStyle.Font.Size = 14;
            titleCellStyle.Font.Bold = true;
            titleCell.EndUpdateFormatting(titleCellStyle);

            // The counter is incremented before each write, so the first field lands on row index
            // 2, leaving row index 1 blank under the title. Hidden fields take no row.
            int rowCount = 1;

            for (int nField = 0; nField < fields.Count; nField++)
            {
                var field = fields[nField];

                if (field.ISVISIBLE)
                {
                    rowCount++;

                    worksheet.Cells[rowCount, 0].Value = field.LABEL;

                    string propName = field.INFODESCCODE.ToString();

                    // As in the PDF section, only the first record supplies values, looked up by
                    // INFODESCCODE as a string key.
                    worksheet.Cells[rowCount, 1].Value = ((dynamic)project.ProjectContent.Records[0])[propName].ToString();
                }
            }
        }
        #endregion
        #endregion
        #endregion
    }
}
