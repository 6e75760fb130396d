/*
 * Builds Excel worksheets and a PDF page from an info record or research objective, using the
 * DevExpress spreadsheet and PDF libraries. The worksheet builders each add or reuse a sheet in a
 * workbook the caller passes in, lay out headers and column widths, and fill one row per visible
 * layout field, media link or task. ExportPdfWorkbook then writes that workbook to a fixed file in
 * the configured export folder and can open it. BuildPdf sets the shared font, brush and processor
 * fields before PdfTitle and BuildCommonSection draw with them, and disposes the processor once
 * the page is rendered.
 */
namespace Fenvalix.ReportService
{
	using Fenvalix.Common;
	using Fenvalix.DataService;
	using Fenvalix.DataService.Wrappers;
	using Fenvalix.Models;
	using DevExpress.Pdf;
	using DevExpress.Spreadsheet;
	using DevExpress.Utils;
	using DevExpress.XtraPrinting;
	using System;
	using System.Collections.Generic;
	using System.Diagnostics;
	using System.IO;
	using System.Linq;
	using Font = System.Drawing.Font;
	using SolidBrush = System.Drawing.SolidBrush;
	using FontStyle = System.Drawing.FontStyle;

    public partial class ReportService : IReportService
    {
		#region Excel
		/// <summary>
		/// Writes a two-column label/value sheet for the record's source: a merged title row, one
		/// row per visible source-layout field, then an optional Repository row.
		/// </summary>
		private void BuildInfoRecSourceWorksheet(Workbook workbook, DocumentDataModelVM infoRec)
		{
			Worksheet ws;
			DynDataSet ds = infoRec.SOURCE.SourceContent;
			SOURCETEMPLATE template = _dataService.GetSourceTemplate(infoRec.SOURCE.SOURCETEMPLATECODE.GetValueOrDefault());

			ws = workbook.Worksheets.Add();
			ws.Name = "Source";
			ChangeTrackingCollection<FieldModelVM> fields = _dataService.GetCurrentSourceLayout().Fields;

			// Column widths start at a floor of 200 and grow to the widest field, then are divided
			// by 100; for example, a widest CONTROLWIDTH of 350 gives a value column width of 3.5.
			double width = 200;
			double labelWidth = 200;
			foreach (FieldModelVM f in fields) {
				width = Math.Max(f.CONTROLWIDTH, width);
				labelWidth = Math.Max(f.LABELWIDTH, labelWidth);
			}
			string title = String.Format("{0}  -  {1}", template.SOURCETEMPLATENAME, infoRec.SOURCE.SOURCELABEL);

			ws.Columns[0].ColumnWidth = labelWidth / 100;
			ws.Columns[1].ColumnWidth = width / 100;

			ws.MergeCells(ws.Range.FromLTRB(0, 0, 1, 0));
			ws.Cells[0, 0].Value = title;
			ws.Rows[0].RowHeight = 0.4;

			Cell cellTitle = ws.Cells[0, 0];
			Formatting cellFormatting = cellTitle.BeginUpdateFormatting();
			cellFormatting.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
			cellFormatting.Font.Size = 14;
			cellFormatting.Font.Bold = true;
			cellTitle.EndUpdateFormatting(cellFormatting);

			// Row 1 stays empty because row is incremented before each write, so the first field
			// lands on row 2.
			int row = 1;

			// Alignment for whole range that will be populated with data.
			CellRange cellRange2 = ws.Range.FromLTRB(0, row, 1, row + fields.Count);
			Formatting cellRange2Frmtng = cellRange2.BeginUpdateFormatting();
			cellRange2Frmtng.Alignment.WrapText = true;
			cellRange2Frmtng.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Top;
			cellRange2.EndUpdateFormatting(cellRange2Frmtng);

			for (int i = 0; i < fields.Count; i++)
			{
				FieldModelVM f = fields[i];

				if (f.ISVISIBLE)
				{
					++row;
					ws.Cells[row, 0].Value = f.LABEL;
					string nm = f.INFODESCCODE.ToString();
					// Only the first record of the source dataset is read, indexed by the field's
					// INFODESCCODE as a string key.
					ws.Cells[row, 1].Value = (CellValue)((dynamic)ds.Records[0])[nm].ToString();
				}
			}
			// Moves to the row after the last field (or to row 2 when no field is visible) for the
			// repository line.
			row++;
			if (infoRec.SOURCE.Repository != null)
			{
				ws.Cells[row, 0].Value = "Repository";
				ws.Cells[row, 1].Value = infoRec.SOURCE.Repository.REPOSITORYNAME ?? "";
			}
		}

		/// <summary>
		/// Adds a "Media Links" sheet with a bordered header row and one row per media link,
		/// placing each thumbnail image in the fifth column.
		/// </summary>
		public void BuildInfoRecMediaLinksWorksheet(Workbook workbook, DocumentDataModelVM infoRec)
		{
			Worksheet ws = workbook.Worksheets.Add();
			ws.Name = "Media Links";

			CellRange cellRange = ws.Range.FromLTRB(0, 0, 4, 0);
			Formatting cellFormatting = cellRange.BeginUpdateFormatting();
			cellFormatting.Font.Name = "Microsoft Sans Serif";
			cellFormatting.Font.Size = 9;
			cellFormatting.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
			cellFormatting.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
			cellFormatting.Alignment.WrapText = true;
			cellFormatting.Borders.SetAllBorders(System.Drawing.Color.Black, BorderLineStyle.Thin);
			cellRange.EndUpdateFormatting(cellFormatting);

			// Data rows run from 1 to MediaLinks.Count, matching the row each link is written to
			// below.
			CellRange dataRange = ws.Range.FromLTRB(0, 1, 4, infoRec.MediaLinks.Count);
			Formatting frmt = dataRange.BeginUpdateFormatting();
			frmt.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
			frmt.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
			frmt.Alignment.WrapText = true;
			dataRange.EndUpdateFormatting(frmt);

			// The thumbnail column is as wide as the widest thumbnail divided by 100, and stays 0
			// when there are no media links.
			double maxThumbnailWidth = 0;

			foreach(MediaLinkModelVM ml in infoRec.MediaLinks)
			{
				maxThumbnailWidth = Math.Max(maxThumbnailWidth, ml.Media.THUMBWIDTH);
			}

			//title
			int col = 0;
			ws.Columns[col].ColumnWidth = 2;
			ws.Cells[0, col].Value = "Title";

			//File Path
			col++;
			ws.Columns[col].ColumnWidth = 3;
			ws.Cells[0, col].Value = "File Path";

			//Tags
			col++;
			ws.Columns[col].ColumnWidth = 2;
			ws.Cells[0, col].Value = "Tags";

			//Description
			col++;
			ws.Columns[col].ColumnWidth = 2;
			ws.Cells[0, col].Value = "Description";

			//Thumbnail
			col++;
			ws.Columns[col].ColumnWidth = maxThumbnailWidth / 100;
			ws.Cells[0, col].Value = "Thumbnail";

			int row = 1;
			col = 0;

			foreach (MediaLinkModelVM ml in infoRec.MediaLinks)
			{
				// Each row's height follows its own thumbnail height divided by 100, so images of
				// different sizes get rows of different heights.
				ws.Rows[row].RowHeight = (ml.Media.THUMBHEIGHT / 100);

				ws.Cells[row, col].Value = ml.Media.TITLE ?? "";
				col++;

				ws.Cells[row, col].Value = ml.Media.FILEPATH ?? "";
				col++;

				ws.Cells[row, col].Value = ml.Media.TAGS ?? "";
				col++;

				ws.Cells[row, col].Value = ml.MediaLink.DESCRIPTION ?? "";
				col++;

				// Links without thumbnail bytes leave the Thumbnail cell empty; otherwise the
				// image is added over the single cell at (row, 4).
				if (ml.Media.THUMBNAIL != null)
				{
					SpreadsheetImageSource ss = SpreadsheetImageSource.FromStream(new MemoryStream(ml.Media.THUMBNAIL));
					ws.Pictures.AddPicture(ss, ws.Range.FromLTRB(col, row, col, row), true);
				}

				row++;
				col = 0;
			}
		}

		/// <summary>
		/// Fills the objective's label/value sheet. If the workbook already holds sheets, it
		/// renames and writes into the first one instead of adding a sheet, so it should be called
		/// before the other builders.
		/// </summary>
		void BuildObjectiveWorksheet(Workbook workbook, RESEARCHOBJECTIVEVM objective)
		{
			Worksheet ws;
			if (workbook.Worksheets.Count == 0)
			{
				ws = workbook.Worksheets.Add();
			}
			else
			{
				ws = workbook.Worksheets[0];
			}

			ws.Name = "Objective";
			ChangeTrackingCollection<FieldModelVM> fields = _dataService.GetCurrentResearchLayout(ETemplateLevelType.Objective).Fields;

			double width = 200;
			double labelWidth = 200;
			foreach (FieldModelVM f in fields) {
				width = Math.Max(f.CONTROLWIDTH, width);
				labelWidth = Math.Max(f.LABELWIDTH, labelWidth);
			}
			string title = objective.TITLE;

			ws.Columns[0].ColumnWidth = labelWidth / 100;
			ws.Columns[1].ColumnWidth = width / 100;

			ws.MergeCells(ws.Range.FromLTRB(0, 0, 1, 0));
			ws.Cells[0, 0].Value = title;
			ws.Rows[0].RowHeight = 0.4;

			// Whole columns 0 and 1 get top alignment and wrapping first; the title cell
			// formatting afterwards overrides that with centered, bold 14-point text.
			Column col = ws.Columns[0];
			Formatting cellFormat = col.BeginUpdateFormatting();
			cellFormat.Alignment.WrapText = true;
			cellFormat.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
			col.EndUpdateFormatting(cellFormat);

			col = ws.Columns[1];
			cellFormat = col.BeginUpdateFormatting();
			cellFormat.Alignment.WrapText = true;
			cellFormat.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
			col.EndUpdateFormatting(cellFormat);

			Cell cellTitle = ws.Cells[0, 0];
			Formatting cellFormatting = cellTitle.BeginUpdateFormatting();
			cellFormatting.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
			cellFormatting.Font.Size = 14;
			cellFormatting.Font.Bold = true;
			cellTitle.EndUpdateFormatting(cellFormatting);

			int row = 1;
			for (int i = 0; i < fields.Count; i++)
			{
				FieldModelVM f = fields[i];

				if (f.ISVISIBLE)
				{
					++row;
					ws.Cells[row, 0].Value = f.LABEL;
					string nm = f.INFODESCCODE.ToString();
					// Values come only from the first record of ObjectiveContent, keyed by the
					// field's INFODESCCODE string.
					ws.Cells[row, 1].Value = (CellValue)((dynamic)objective.ObjectiveContent.Records[0])[nm].ToString();
				}
			}
		}

		/// <summary>
		/// Adds a "Tasks" sheet with a bordered header row and one row per task in the objective's
		/// task order.
		/// </summary>
		void BuildTasksListWorksheet(Workbook workbook, RESEARCHOBJECTIVEVM objective)
		{
			Worksheet ws = workbook.Worksheets.Add();
			ws.Name = "Tasks";
			// The header formatting spans columns 0 to 10, wider than the nine labelled columns
			// set below.
			CellRange cell = ws.Range.FromLTRB(0, 0, 10, 0);
			Formatting cellFormat = cell.BeginUpdateFormatting();
			cellFormat.Font.Name = "Microsoft Sans Serif";
			cellFormat.Font.Size = 9;
			cellFormat.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
			cellFormat.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
			cellFormat.Alignment.WrapText = true;
			cellFormat.Borders.SetAllBorders(System.Drawing.Color.Black, BorderLineStyle.Thin);
			cell.EndUpdateFormatting(cellFormat);

			int col = 0; ;

			// Task ID
			ws.Columns[col].ColumnWidth = 0.7;
			ws.Cells[0, col].Value = "Task ID";
			
			// Title
			col++;
			ws.Columns[col].ColumnWidth = 1.75;
			ws.Cells[0, col].Value = "Task Title";
			
			// Alt ID
			col++;
			ws.Columns[col].ColumnWidth = 1;
			ws.Cells[0, col].Value = "Alternate ID";
			
			// Priority
			col++;
			ws.Columns[col].ColumnWidth = 0.5;
			ws.Cells[0, col].Value = "Priority";
			
			// Completed
			col++;
			ws.Columns[col].ColumnWidth = 0.75;
			ws.Cells[0, col].Value = "Completed";
			
			// Search Params
			col++;
			ws.Columns[col].ColumnWidth = 2;
			ws.Cells[0, col].Value = "Search Parameters";
			
			// Results
			col++;
			ws.Columns[col].ColumnWidth = 2;
			ws.Cells[0, col].Value = "Results";

			col++;
			ws.Columns[col].ColumnWidth = 2;
			ws.Cells[0, col].Value = "Last Date Updated";

			// Comments
			col++;
			ws.Columns[col].ColumnWidth = 2;
			ws.Cells[0, col].Value = "Comments";

			int row = 1;
			col = 0;
			foreach (RESEARCHTASKVM t in objective.Tasks)
			{
				// Each task row gets a thin top border across columns 0 to 10, which visually
				// separates consecutive tasks.
				CellRange cellRng = ws.Range.FromLTRB(0, row, 10, row);
				Formatting cellFrmt = cellRng.BeginUpdateFormatting();
				cellFrmt.Borders.TopBorder.Color = System.Drawing.Color.Black;
				cellFrmt.Borders.TopBorder.LineStyle = BorderLineStyle.Thin;
				cellRng.EndUpdateFormatting(cellFrmt);

				ws.Cells[row, col].Value = t.TASKID;
				col++;

				ws.Cells[row, col].Value = t.TITLE ?? "";
				col++;

				ws.Cells[row, col].Value = t.ALTERNATEID ?? "";
				col++;

				ws.Cells[row, col].Value = t.PRIORITYRATING;
				col++;

				// COMPLETED is written as its string form, so the cell holds text rather than a
				// boolean value.
				ws.Cells[row, col].Value = t.COMPLETED.ToString() ?? "";
				col++;

				ws.Cells[row, col].Value = t.SEARCHPARAMETERS ?? "";
				col++;

				ws.Cells[row, col].Value = t.RESULTS ?? "";
				col++;

				ws.Cells[row, col].Value = t.UpdatedDateStr ?? "";
				col++;

				ws.Cells[row, col].Value = t.COMMENTS ?? "";

				row++;
				col = 0;
			}

			// Runs after the loop so row is one past the last task. The range covers every data
			// row and, with no tasks, only row 1.
			CellRange dataArea = ws.Range.FromLTRB(0, 1, 10, row);
			Formatting cell200Formatting = dataArea.BeginUpdateFormatting();
			cell200Formatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Top;
			cell200Formatting.Alignment.WrapText = true;
			dataArea.EndUpdateFormatting(cell200Formatting);
		}

		/// <summary>
		/// Writes the workbook to TestDoc.pdf in the configured export folder, overwriting any
		/// earlier export. When displayFile is true, it opens that file with the system's
		/// associated application.
		/// </summary>
		private void ExportPdfWorkbook(Workbook workbook, bool displayFile)
		{
			PdfExportOptions pdfExportOptions = new PdfExportOptions();
			pdfExportOptions.DocumentOptions.Title = "Test Document";
			pdfExportOptions.DocumentOptions.Application = "Fenvalix";
			pdfExportOptions.ConvertImagesToJpeg = false;
			pdfExportOptions.ImageQuality = PdfJpegImageQuality.Medium;
			workbook.ExportToPdf(Path.Combine(_configService.GetOptions().StartingExcelExportFolderPath, "TestDoc.pdf"), pdfExportOptions);

			if (displayFile)
			{
				Process.Start(Path.Combine(_configService.GetOptions().StartingExcelExportFolderPath, "TestDoc.pdf"));
			}
		}
		#endregion

		/// <summary>
		/// Creates an empty document at Result.pdf, draws the title and common section onto one
		/// graphics surface, and renders it as a single Letter page, rotated when
		/// options.IsLandscape is set.
		/// </summary>
		private void BuildPdf(DocumentDataModelVM infoRec, TEMPLATEVM template, FieldSetModelVM CommonFieldSet, RecordOutputOptions options)
		{
			// These shared fields must be assigned before PdfTitle and BuildCommonSection run,
			// since both draw with them.
			_TitleFont = new Font("Times New Roman", 20, FontStyle.Bold);
			_LabelFont = new Font("Arial", 8, FontStyle.Italic);
			_TextFont = new Font("Arial", 10);

			_TitleBrush = (SolidBrush)System.Drawing.Brushes.Black;
			_TextBrush = (SolidBrush)System.Drawing.Brushes.Black;
			_LabelBrush = (SolidBrush)System.Drawing.Brushes.Black;

			_PdfDocumentProcessor = new PdfDocumentProcessor();
			_PdfDocumentProcessor.CreateEmptyDocument(Path.Combine(_configService.GetOptions().StartingExcelExportFolderPath, "Result.pdf"));
			using (PdfGraphics graph = _PdfDocumentProcessor.CreateGraphics())
			{
				// For example, a template titled "Census" and a place summary "Springfield" give
				// the title "Census  -  Springfield", with two spaces on each side of the dash.
				string docTitle = String.Format("{0}  -  {1}", template.TITLE, infoRec.PLACESUMMARY);
				PdfTitle(docTitle, graph);

				BuildCommonSection(infoRec, template, CommonFieldSet, graph, options.IsLandscape);
				// Drawing calls only accumulate on the graphics object; RenderNewPage puts them
				// onto a new page, so it must come after all drawing and inside the using block.
				if (options.IsLandscape)
					_PdfDocumentProcessor.RenderNewPage(PdfPaperSize.LetterRotated, graph);
				else
					_PdfDocumentProcessor.RenderNewPage(PdfPaperSize.Letter, graph);
			}

			// The field is cleared after disposal so that no later call can reach the disposed
			// processor through it.
			_PdfDocumentProcessor.Dispose();
			_PdfDocumentProcessor = null;
		}

        /// <summary>
        /// Draws the title at the page origin with the title font and brush that BuildPdf assigns.
        /// </summary>
        private void PdfTitle(string title, PdfGraphics graph)
        {
            graph.DrawString(title, _TitleFont, _TitleBrush, 0,0);
        }
	}
}
