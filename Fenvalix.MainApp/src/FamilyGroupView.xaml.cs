/*
 * Renders the subject comparison held by a SubjectComparerViewModel DataContext into a two-sheet
 * spreadsheet control and lets the user export it. On load, the parameterless BuildWorksheet
 * creates a fresh document, stores row and column counts and theme colors in fields, then fills a
 * parents sheet and a children sheet through its overload. The overload formats fixed ranges, then
 * hands off to FillSubjectNames for the name column and to FillInfoRecDescs for the headers and
 * data. FillInfoRecDescs calls FillParentChildCells for each record, which writes and colors the
 * cells and widens the bordered area through ref arguments. The context menu drops the clipboard
 * and hyperlink commands and adds PDF and Excel export items.
 */
using Fenvalix.Common;
using DevExpress.Spreadsheet;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Dialogs;
using DevExpress.Xpf.Spreadsheet.Menu;
using DevExpress.XtraSpreadsheet.Commands;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using Fenvalix.DataAccess;
using System;

namespace Fenvalix.MainApp
{
  /// <summary>
  /// Interaction logic for FamilyGroupView.xaml
  /// </summary>
  public partial class FamilyGroupView : UserControl
  {
    /// <summary>
    /// Count of FamilyInfoRecs. It sizes the header and data formatting ranges and is set before
    /// either sheet is built.
    /// </summary>
    int NumColumns;
    /// <summary>
    /// Count of FamilySubjects. It sizes the name-column and data formatting ranges.
    /// </summary>
    int NumRows;
    /// <summary>
    /// Taken from the document theme before the sheets are filled, because FillParentChildCells
    /// reads its accent colors.
    /// </summary>
    ThemeColorScheme themeColors;

    public FamilyGroupView()
    {
      InitializeComponent();
		}

		/// <summary>
		/// Rebuilds the whole document on every load. DataContext must already be a
		/// SubjectComparerViewModel, or the casts in the build methods throw.
		/// </summary>
		private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
      BuildWorksheet();
    }

    /// <summary>
    /// build the spreadsheet in the FamilySheetControl based on the processed data from the ViewModel
    /// </summary>
    private void BuildWorksheet()
    {
      // create a default document
      FamilySheetControl.CreateNewDocument();

      NumRows = ((SubjectComparerViewModel)DataContext).FamilySubjects.Count;
      NumColumns = ((SubjectComparerViewModel)DataContext).FamilyInfoRecs.Count;

      // rename and create worksheets
      FamilySheetControl.Document.Worksheets[0].Name = "Families as Parents";

      // The new sheet lands at index 1, which the child-sheet build below relies on.
      FamilySheetControl.Document.Worksheets.Add("Families as Children");

      WorkbookTheme theme = FamilySheetControl.Document.Theme;
      // Must run before the sheet builds, which color group cells from these colors.
      themeColors = theme.GetColors();

      // populate the worksheets

      BuildWorksheet(FamilySheetControl.Document.Worksheets[0], EParentChild.Parent);
      BuildWorksheet(FamilySheetControl.Document.Worksheets[1], EParentChild.Child);

      // set default worksheet
      FamilySheetControl.Document.Worksheets.ActiveWorksheet = FamilySheetControl.Document.Worksheets[0];
    }

    /// <summary>
    /// Applies the same layout to either sheet; only the row and column positions used by the fill
    /// methods differ by displayType.
    /// </summary>
    private void BuildWorksheet(Worksheet worksheet, EParentChild displayType)
    {
      #region Set Column Widths and Formatting

      // Widens the first column, which holds the subject labels.
      worksheet.Columns[0].Width = 600;

      // family name column (column 0)
      CellRange columnA = worksheet.Range.FromLTRB(0, 0, 0, NumRows + 1);
      // FromLTRB takes zero-based left, top, right, bottom, inclusive, so with 3 subjects this
      // covers column 0, rows 0 to 4.
      Formatting cellFormat = columnA.BeginUpdateFormatting();

      cellFormat.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Left;
      cellFormat.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;

      columnA.EndUpdateFormatting(cellFormat);
      worksheet.Rows[0].AutoFit();

      // header row (row 0)
      CellRange titleRow = worksheet.Range.FromLTRB(1, 0, NumColumns + 1, 0);
      Formatting cellFormatTR = titleRow.BeginUpdateFormatting();
      cellFormatTR.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
      cellFormatTR.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
      // Turns the header titles vertical so the many record columns can stay narrow.
      cellFormatTR.Alignment.RotationAngle = 90;
      cellFormatTR.Alignment.WrapText = true;

      titleRow.EndUpdateFormatting(cellFormatTR);

      // data columns (columns 1 - n) - center the data
      CellRange dataColumns = worksheet.Range.FromLTRB(1, 1, NumColumns + 1, NumRows + 1);
      // Starts at row 1 and column 1 so the header row and the name column keep their own
      // alignment.
      Formatting cellFormatDC = dataColumns.BeginUpdateFormatting();
      cellFormatDC.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
      cellFormatDC.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;

      dataColumns.EndUpdateFormatting(cellFormatDC);

      #endregion

      FillSubjectNames(worksheet, displayType);
      FillInfoRecDescs(worksheet, displayType);
    }

    /// <summary>
    /// Uses PDisplayRow on the parents sheet and CDisplayRow on the children sheet. Only positive
    /// rows are written, so row 0 stays the header and a subject whose row is 0 is left off that
    /// sheet. A subject named Smith with ID 42 shows as "Smith [42]"; the selected subject is
    /// italic.
    /// </summary>
    private void FillSubjectNames(Worksheet worksheet, EParentChild displayType)
    {
      // fill Subject Names
      if (displayType == EParentChild.Parent)
      {
        foreach (KeyValuePair<long, SubjectCompareModel> kvp in ((SubjectComparerViewModel)DataContext).FamilySubjects)
        {
          if (kvp.Value.PDisplayRow > 0)
          {
            Cell cell = worksheet.Cells[kvp.Value.PDisplayRow, 0];
            cell.Value = $"{kvp.Value.SubjectName} [{kvp.Value.ID}]";
            if (kvp.Value.SelectedSubject)
              cell.Font.FontStyle = SpreadsheetFontStyle.Italic;
          }
        }
      }

      else
      {
        foreach (KeyValuePair<long, SubjectCompareModel> kvp in ((SubjectComparerViewModel)DataContext).FamilySubjects)
        {
          if (kvp.Value.CDisplayRow > 0)
          {
            Cell cell = worksheet.Cells[kvp.Value.CDisplayRow, 0];
            cell.Value = $"{kvp.Value.SubjectName} [{kvp.Value.ID}]";
            if (kvp.Value.SelectedSubject)
              cell.Font.FontStyle = SpreadsheetFontStyle.Italic;
          }
        }
      }
    }

    /// <summary>
    /// A record gets a header and cells only when its parent or child subject list, matching
    /// displayType, is not empty. maxRow and maxCol start at 0 and rise only through
    /// FillParentChildCells.
    /// </summary>
    private void FillInfoRecDescs(Worksheet worksheet, EParentChild displayType)
    {
      int maxRow = 0;
      int maxCol = 0;

      foreach (KeyValuePair<long, InfoRecCompareModel> kvp in ((SubjectComparerViewModel)DataContext).FamilyInfoRecs)
      {
        if (displayType == EParentChild.Parent && kvp.Value.PSubjList.Count > 0)
        {
          // The header goes in row 0 at the record's parent column; the child branch below uses
          // CColumnNum instead.
          worksheet.Cells[0, kvp.Value.PColumnNum].Value = kvp.Value.InfoRecTitle;
          FillParentChildCells(worksheet, displayType, kvp.Value.ID, ref maxRow, ref maxCol);
        }

        else if (displayType == EParentChild.Child && kvp.Value.CSubjList.Count > 0)
        {
          worksheet.Cells[0, kvp.Value.CColumnNum].Value = kvp.Value.InfoRecTitle;
          FillParentChildCells(worksheet, displayType, kvp.Value.ID, ref maxRow, ref maxCol);

        }
      }
      // The border runs from the top-left cell to the farthest data cell written. For example,
      // cells at (5,3) and (2,7) give rows 0 to 5 and columns 0 to 7. If no data cell was written,
      // only cell (0,0) is bordered.
      worksheet.Range.FromLTRB(0, 0, maxCol, maxRow).Borders.SetAllBorders(Color.DarkGray, BorderLineStyle.Medium);
    }

    /// <summary>
    /// Gets this record's cells from the view model and writes each one at its own Row and Column.
    /// Rows at 0 or below are skipped, so the header row is never overwritten.
    /// </summary>
    private void FillParentChildCells(Worksheet worksheet, EParentChild displayType, long infoRecID, ref int maxRow, ref int maxCol)
    {

      List<ParentChildDisplayModel> infoRecsData = ((SubjectComparerViewModel)DataContext).GetParentChildDisplayData(displayType, infoRecID);

      foreach (ParentChildDisplayModel ic in infoRecsData)
      {
        if (ic.Row > 0)
        {
          Cell cell = worksheet.Cells[ic.Row, ic.Column];

          cell.Value = ic.Content;
          // Groups 1 to 6 get an accent fill below, so their text turns white. Any other group
          // number keeps the default font and fill.
          if (ic.FamilyGroupNumber >= 1 && ic.FamilyGroupNumber <= 6)
            cell.Font.Color = Color.White;
          if (ic.IsSelectedSubject)
            cell.Font.FontStyle = SpreadsheetFontStyle.Italic;

          // total fields cells will retain the default "No Group" cell color since a field total is not properly assigned to any one group
          switch (ic.FamilyGroupNumber)
          {
            case 1:
              cell.FillColor = themeColors.Accent1;
              break;
            case 2:
              cell.FillColor = themeColors.Accent2;
              break;
            case 3:
              cell.FillColor = themeColors.Accent3;
              break;
            case 4:
              cell.FillColor = themeColors.Accent4;
              break;
            case 5:
              cell.FillColor = themeColors.Accent5;
              break;
            case 6:
              cell.FillColor = themeColors.Accent6;
              break;
          }

          // These running maximums set the bordered range in FillInfoRecDescs.
          maxRow = System.Math.Max(ic.Row, maxRow);
          maxCol = System.Math.Max(ic.Column, maxCol);
        }
      }
    }

    #region Export to Pdf or Excel Event Handlers

    /// <summary>
    /// Exports the entire workbook, both sheets, not just the active one.
    /// </summary>
    private void PdfExportSSMenu_Click(object sender, RoutedEventArgs e)
    {
      DXSaveFileDialog itemDialog = new DXSaveFileDialog()
      {
        AddExtension = true,
        Title = "Select file to export as pdf:",
        DefaultExt = "pdf",
        OverwritePrompt = true,
        ValidateNames = true,
        Filter = "Pdf files (*.pdf)|*.pdf"
      };

      // ShowDialog returns a nullable bool, so both false and null count as a cancel.
      if (itemDialog.ShowDialog() == true)
      {
        string fileName = itemDialog.FileName;

        // Retrieve the document from the spreadsheet control.
        IWorkbook workbook = FamilySheetControl.Document;

        // Create a stream to save the document.
        using (FileStream stream = new FileStream(fileName, FileMode.Create))
        {
          // Export the document to the specified stream.
          workbook.ExportToPdf(stream);
        }
        // The using block has already closed the stream, so the file is complete before its path
        // is passed to Process.Start.
        System.Diagnostics.Process.Start(fileName);
      }
    }

    /// <summary>
    /// Saves the control's document under the chosen .xlsx path, then passes that path to
    /// Process.Start.
    /// </summary>
    private void WBSaveAsSSMenu_Click(object sender, RoutedEventArgs e)
    {
      DXSaveFileDialog itemDialog = new DXSaveFileDialog()
      {
        AddExtension = true,
        Title = "Select file to Save as MS Excel Spreadsheet:",
        DefaultExt = "xlsx",
        OverwritePrompt = true,
        ValidateNames = true,
        Filter = "Excel files (*.xlsx)|*.xlsx"
      };

      if (itemDialog.ShowDialog() == true)
      {
        string fileName = itemDialog.FileName;

        FamilySheetControl.SaveDocument(fileName);
        System.Diagnostics.Process.Start(fileName);
      }
    }

    #endregion

    /// <summary>
    /// Runs each time the menu opens. It makes new export items on every opening, all wired to the
    /// same two click handlers.
    /// </summary>
    private void FamilySheetControl_PopupMenuShowing(object sender, PopupMenuShowingEventArgs e)
    {
      // Remove clipboard and hyperlink commands
      e.Customizations.Add(new RemoveSpreadsheetCommandAction() { Id = SpreadsheetCommandId.CutSelection });
      e.Customizations.Add(new RemoveSpreadsheetCommandAction() { Id = SpreadsheetCommandId.CopySelection });
      e.Customizations.Add(new RemoveSpreadsheetCommandAction() { Id = SpreadsheetCommandId.PasteSelection });
      e.Customizations.Add(new RemoveSpreadsheetCommandAction() { Id = SpreadsheetCommandId.InsertHyperlinkContextMenuItem});

      BarButtonItem itemPdfExport = new BarButtonItem();
      itemPdfExport.Name = "ExportToPdf";
      itemPdfExport.Content = "Export To Pdf";
      itemPdfExport.ItemClick += PdfExportSSMenu_Click;
      e.Customizations.Add(itemPdfExport);
      
      BarButtonItem itemExcelExport = new BarButtonItem();
      itemExcelExport.Name = "ExportToExcel";
      itemExcelExport.Content = "Export To Excel";
      itemExcelExport.ItemClick += WBSaveAsSSMenu_Click;
      e.Customizations.Add(itemExcelExport);
    }
  }
}
