/*
 * Shows early census records in a window with a census tree and a spreadsheet, and builds one
 * spreadsheet grid per census type from the records the user picks. The constructor turns the
 * passed document and subject items into subject IDs, loads the census list through
 * EarlyCensusViewModel, and sizes the window from saved settings scaled by the app zoom. Expanding
 * tree nodes loads their children on demand; the Apply button commits selections and rebuilds the
 * workbook, where BuildWorksheet lays out headers, age-range labels, merged data spans and a
 * trailing Notes column. Names can be dragged from the family tree and dropped only into the Notes
 * column or to its right, whose position BuildWorksheet records per sheet. Closing saves unscaled
 * window and splitter sizes, then detaches the view model.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Input;
using DevExpress.Mvvm;
using DevExpress.Spreadsheet; // for DevExpress workbook
using DevExpress.Xpf.Core;    // for themed window and record drag event args
using DevExpress.Xpf.Grid.TreeList; // for TreeListNodeEventargs
using System.Drawing; // for color enumerations etc.

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for EarlyCensusWorksheet.xaml
    /// </summary>
    public partial class EarlyCensusWorksheet : ThemedWindow
    {
        /// <summary>
        /// Name of the family tree record being dragged; it becomes the string payload of the drag.
        /// </summary>
        private string DragItem;
        /// <summary>
        /// Notes column index of the most recently built sheet; drag-over uses it when the current
        /// sheet has no entry in _notesColumns.
        /// </summary>
        private int _NotesColumn;
        /// <summary>
        /// Maps worksheet name to its Notes column index; cleared whenever a new document is
        /// created, and filled by BuildWorksheet.
        /// </summary>
        private readonly Dictionary<string, int> _notesColumns = new Dictionary<string, int>();
        /// <summary>
        /// App zoom factor; window sizes are saved unscaled and multiplied by this on load, then
        /// divided on close, so a stored width of 800 at zoom 1.25 opens at 1000 and saves back as
        /// 800.
        /// </summary>
        private double _zoomScale = 1d;
        /// <summary>
        /// Set false when no early census records exist, at which point the constructor also closes
        /// the window.
        /// </summary>
        public bool HasData { get; set; } = true;
        /// <summary>
        /// Builds the window for the given selection, which may hold document items, subject items
        /// or nothing; a null selection sends an empty ID list to the view model.
        /// </summary>
        public EarlyCensusWorksheet(System.Collections.ObjectModel.ObservableCollection<object> selectedRecords)
        {
            InitializeComponent();
            // The whole content is scaled by a layout transform, so the window size is multiplied
            // by the same factor to keep the stored proportions.
            _zoomScale = ((App)System.Windows.Application.Current).ZoomScale;
            ((System.Windows.FrameworkElement)Content).LayoutTransform = new System.Windows.Media.ScaleTransform(_zoomScale, _zoomScale);

            Height = Fenvalix.MainApp.Properties.Settings.Default.EarlyCensusHeight * _zoomScale;
            Width = Fenvalix.MainApp.Properties.Settings.Default.EarlyCensusWidth * _zoomScale;

            // Reload the census list according to the passed records.
            List<long> recIDs = new List<long>();
            if (selectedRecords != null)
            {
                foreach (var item in selectedRecords)
                {
                    // Exact type comparison: only objects whose runtime type is exactly one of
                    // these two classes are used, and other items are ignored.
                    if (item.GetType() == typeof(Fenvalix.Common.DocListItemModel))
                    {
                        Fenvalix.Common.DocListItemModel rec = (Fenvalix.Common.DocListItemModel)item;
                        // A document item contributes all of its subjects, as looked up by the
                        // view model from the document ID.
                        recIDs.AddRange(((EarlyCensusViewModel)DataContext).GetSubjectsForInfoRec(rec.ID));
                    }
                    else if (item.GetType() == typeof(Fenvalix.Common.SubjListItemModel))
                    {
                        Fenvalix.Common.SubjListItemModel sub = (Fenvalix.Common.SubjListItemModel)item;
                        // A subject item contributes its own ID directly.
                        recIDs.Add(sub.ID);

                    }
                }
            }
            // A false result means nothing could be loaded; the user is told, HasData is cleared
            // and the window closes.
            if (((EarlyCensusViewModel)DataContext).ReLoadCensusList(recIDs) == false)
            {
                System.Windows.MessageBox.Show("No early census records have been entered.", "No records found");
                HasData = false;
                Close();
            }
            // Lets the spreadsheet control open, save and create documents.
            CensusSpreadsheetControl.Options.Behavior.Open = DevExpress.XtraSpreadsheet.DocumentCapability.Enabled;
            CensusSpreadsheetControl.Options.Behavior.Save = DevExpress.XtraSpreadsheet.DocumentCapability.Enabled;
            CensusSpreadsheetControl.Options.Behavior.CreateNew = DevExpress.XtraSpreadsheet.DocumentCapability.Enabled;

            // Turns off the main window's busy indicator and removes any cursor override once
            // setup is done.
            Messenger.Default.Send(new Fenvalix.Common.BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = true });
            System.Windows.Input.Mouse.OverrideCursor = null;
        }

        /// <summary>
        /// Persists window and splitter sizes, then lets the view model clean up before detaching
        /// it.
        /// </summary>
        private void ThemedWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // DataContext is set to null at the end of this handler, so a later Closing does
            // nothing instead of casting a null view model.
            if (DataContext == null)
            {
                return;
            }
            // Sizes are divided by the zoom so the stored values stay independent of the zoom
            // setting.
            Fenvalix.MainApp.Properties.Settings.Default.EarlyCensusHeight = Height / _zoomScale;
            Fenvalix.MainApp.Properties.Settings.Default.EarlyCensusWidth = Width / _zoomScale;
            // Splitter sizes held by the view model are turned into setting strings by
            // XTools.ConvertGLToSettingsStr.
            Fenvalix.MainApp.Properties.Settings.Default.EarlyCensusSplitHgt = Fenvalix.Common.XTools.ConvertGLToSettingsStr(((EarlyCensusViewModel)DataContext).SubjTreeHgt);
            Fenvalix.MainApp.Properties.Settings.Default.EarlyCensusSplitWidth = Fenvalix.Common.XTools.ConvertGLToSettingsStr(((EarlyCensusViewModel)DataContext).SidePanelWidth);
            Fenvalix.MainApp.Properties.Settings.Default.Save();
            ((EarlyCensusViewModel)DataContext).WindowClosing();
            DataContext = null;
        }
        /// <summary>
        /// Loads census heads on demand for nodes at levels 0 and 1, and lets deeper nodes expand
        /// freely.
        /// </summary>
        private void TreeListView_NodeExpanding(object sender, TreeListNodeAllowEventArgs e)
        {
            var node = e.Node;
            int nodeLevel = ((Fenvalix.Common.EarlyCensusObject)node.Content).Level;

            switch (nodeLevel)
            {
                case 0:
                case 1:
                    // Data updates are batched so that adding children during the load is shown as
                    // one refresh.
                    CensusTree.BeginDataUpdate();
                    if (((EarlyCensusViewModel)DataContext).LoadCensusHeadsCommand.CanExecute(node))
                    {
                        ((EarlyCensusViewModel)DataContext).LoadCensusHeadsCommand.Execute(node);
                    }
                    // Expansion is refused when loading produced no children, so an empty node
                    // does not open.
                    e.Allow = ((Fenvalix.Common.EarlyCensusObject)node.Content).Children.Count > 0;
                    CensusTree.EndDataUpdate();
                    break;
                default:
                    e.Allow = true;
                    break;
            }
        }

        /// <summary>
        /// When a node with children changes check state, expands it and each direct child so its
        /// contents are shown.
        /// </summary>
        private void CensusTreeView_NodeCheckStateChanged(object sender, TreeListNodeEventArgs e)
        {
            if (e.Node.HasChildren)
            {
                e.Node.ExpandAll();
                foreach (var childNode in e.Node.Nodes)
                {
                    childNode.ExpandAll();
                }
            }
        }
        /// <summary>
        /// Starts a fresh workbook from the view model's SelectedObjects, with three sheets when
        /// any census has Other Free or Slaves columns and one sheet otherwise.
        /// </summary>
        private void DisplayCensusSpreadsheet()
        {
            var selectedObjects = ((EarlyCensusViewModel)DataContext).SelectedObjects;

            // determine whether there are there are multiple column layouts going off to the side
            var hasMulitLayouts = false;

            foreach (var censusObj in selectedObjects)
            {
                // Each Count guard makes sure the layout list is long enough before indexing it by
                // census type; a census with non-empty Other Free or Slaves columns turns on the
                // three-sheet mode.
                if ((censusObj.ColumnLayouts.Count > 1) && (censusObj.ColumnLayouts[(int)Fenvalix.Common.ECensusType.OtherFree].Columns.Count > 0))
                {
                    hasMulitLayouts = true;
                }
                if ((censusObj.ColumnLayouts.Count > 2) && (censusObj.ColumnLayouts[(int)Fenvalix.Common.ECensusType.Slaves].Columns.Count > 0))
                {
                    hasMulitLayouts = true;
                }
            }

            // A new document discards earlier sheets, so the per-sheet Notes positions are cleared
            // with it.
            CensusSpreadsheetControl.CreateNewDocument();
            _notesColumns.Clear();
            if(hasMulitLayouts)
            {
                CensusSpreadsheetControl.Document.Worksheets[0].Name = "Free White";
                CensusSpreadsheetControl.Document.Worksheets.Add("All other free");
                CensusSpreadsheetControl.Document.Worksheets.Add("Slaves");
                // Sheets are built in the same order they were added, so sheet index 0, 1 and 2
                // match FreeWhite, OtherFree and Slaves.
                BuildWorksheet(CensusSpreadsheetControl.Document.Worksheets[0], Fenvalix.Common.ECensusType.FreeWhite);
                BuildWorksheet(CensusSpreadsheetControl.Document.Worksheets[1], Fenvalix.Common.ECensusType.OtherFree);
                BuildWorksheet(CensusSpreadsheetControl.Document.Worksheets[2], Fenvalix.Common.ECensusType.Slaves);
            }
            else
            {
               // In single-sheet mode only the FreeWhite layout is drawn, under a name that covers
               // everyone.
               CensusSpreadsheetControl.Document.Worksheets[0].Name = "All Persons";
                BuildWorksheet(CensusSpreadsheetControl.Document.Worksheets[0], Fenvalix.Common.ECensusType.FreeWhite);
            }
            CensusSpreadsheetControl.Document.Worksheets.ActiveWorksheet = CensusSpreadsheetControl.Document.Worksheets[0];
        }

        /// <summary>
        /// Fills one sheet for a single census type: row 0 holds the titles, row 1 the year and ID,
        /// row 2 the rotated name and location, rows 3 and possibly 4 the column headers, then one
        /// data row per age range, followed by the Notes column.
        /// </summary>
        private void BuildWorksheet(DevExpress.Spreadsheet.Worksheet worksheet, Fenvalix.Common.ECensusType censusType)
        {
            // Censuses are sorted by year so that the data columns, which use a running counter,
            // come out in chronological order.
            var selectedObjects = ((EarlyCensusViewModel)DataContext).SelectedObjects.OrderBy(c => c.Year).ToList();

            worksheet.Comments.Clear();
            // Returns before BeginUpdate, so no EndUpdate is owed; in that case no Notes column is
            // recorded for this sheet, and drag-over falls back to _NotesColumn.
            if (((EarlyCensusViewModel)DataContext).HasEarlyCensusCheck(selectedObjects, false) == false)
            {
                return;
            }
            worksheet.Workbook.BeginUpdate(); // note that this must be within this condition
            // Establish boundaries for records

            int maxHeaderCt = 0;
            // maxHeaderCt is the largest header-label count across all censuses and decides
            // whether header rows 3 and 4 are used; totColCt counts every column of this type
            // across all censuses, for example 6 plus 4 gives 10.
            int totColCt = 0;
            foreach (var censusObj in selectedObjects)
            {
                foreach (var record in censusObj.HeaderLabels[censusType])
                {
                    if (record.Value.Count > maxHeaderCt)
                    {
                        maxHeaderCt = record.Value.Count;
                    }
                }
                foreach (var column in censusObj.ColumnLayouts[(int)censusType].Columns)
                {
                    totColCt++;
                }
            }

            // Create header material
            worksheet.Columns[0].ColumnWidth = 250;
            worksheet.Rows[0].AutoFit();
            var cellHdr1 = worksheet.Cells["A1"];
            var cellHdr2 = worksheet.Cells["B1"];
            cellHdr1.Font.FontStyle = DevExpress.Spreadsheet.SpreadsheetFontStyle.Italic;
            cellHdr1.Alignment.WrapText = true;
            cellHdr1.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
            cellHdr1.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
            cellHdr1.Value = "Birth\nYear Range";
            // Merges row 0 from column 1 through column totColCt, so with 10 columns the "Census
            // Data" title spans B1 to K1.
            var rngHdr = worksheet.Range.FromLTRB(1, 0, totColCt, 0);
            worksheet.MergeCells(rngHdr);
            cellHdr2.Font.FontStyle = DevExpress.Spreadsheet.SpreadsheetFontStyle.Italic;
            cellHdr2.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
            cellHdr2.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
            cellHdr2.Value = "Census Data";
            // maxRow tracks the lowest header row used; it stays 3 unless some census needs a
            // second header row.
            int maxRow = 3;
            worksheet.Rows[1].AutoFit();
            foreach (var censusObj in selectedObjects)
            {
                var clmColumn = censusObj.ColumnLayouts[(int)censusType];
                // Censuses with no columns for this type get no header block.
                if (clmColumn.Columns.Count == 0)
                {
                    continue;
                }
                // Each census header spans its layout's columns from WrkSheetColumnNo, for example
                // column 1 and 6 columns covers indices 1 to 6.
                var rngYear = worksheet.Range.FromLTRB(clmColumn.WrkSheetColumnNo, 1, clmColumn.WrkSheetColumnNo + clmColumn.NumCensusColumns - 1, 1);
                worksheet.MergeCells(rngYear);
                DevExpress.Spreadsheet.Formatting fmt = rngYear.BeginUpdateFormatting();
                fmt.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
                fmt.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
                rngYear.EndUpdateFormatting(fmt);
                if (censusObj.ExtendedYear)
                {
                    rngYear.Value = $"{censusObj.Year}   [ID: {censusObj.InfoRecID}] ";
                }
                else
                {
                    rngYear.Value = $"{censusObj.Year}   [ID: {censusObj.InfoRecID}] ";
                }
                worksheet.Rows[2].Height = 500;
                var rngNameLoc = worksheet.Range.FromLTRB(clmColumn.WrkSheetColumnNo, 2, clmColumn.WrkSheetColumnNo + clmColumn.NumCensusColumns - 1, 2);
                worksheet.MergeCells(rngNameLoc);
                DevExpress.Spreadsheet.Formatting fmt2 = rngNameLoc.BeginUpdateFormatting();
                fmt2.Alignment.WrapText = true;
                fmt2.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
                fmt2.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
                // Name and location are rotated 90 degrees so a tall, narrow merged cell can hold
                // them; row 2 is given a height of 500 for this.
                fmt2.Alignment.RotationAngle = 90;
                rngNameLoc.EndUpdateFormatting(fmt2);
                rngNameLoc.Value = censusObj.Name + "\n" + censusObj.Location;
                int firstSpanHeaderCt = clmColumn.Columns[0].HeaderText.Count;
                string label1 = clmColumn.Columns[0].HeaderText[0];
                string label2 = "";
                int spann = 0;

                int rwPos = 3;
                int offset = 0;

                // Two header texts on the first column mean a two-level header: group labels go on
                // row 3 and the sub-labels, HeaderText[1], go on row 4.
                if (firstSpanHeaderCt == 2)
                {
                    foreach (var col in censusObj.ColumnLayouts[(int)censusType].Columns)
                    {
                        // Case-insensitive count of the columns under the first group label; a
                        // different label becomes label2, and if several differ the last one wins.
                        if (string.Compare(col.HeaderText[0], label1, true) == 0)
                        {
                            spann++;
                        }
                        else
                        {
                            label2 = col.HeaderText[0];
                        }
                    }
                    rwPos = 4;
                    offset = 1;

                    var rng1 = worksheet.Range.FromLTRB(clmColumn.WrkSheetColumnNo, 3, clmColumn.WrkSheetColumnNo + spann - 1, 3);
                    // The second group starts right after the first and is given the same width,
                    // spann columns; with five "Males" columns both groups cover five columns, the
                    // second starting five columns later.
                    var rng2 = worksheet.Range.FromLTRB(clmColumn.WrkSheetColumnNo + spann, 3, clmColumn.WrkSheetColumnNo + spann + spann - 1, 3);
                    var rngSpan = worksheet.Range.FromLTRB(clmColumn.WrkSheetColumnNo, 3, clmColumn.WrkSheetColumnNo + spann + spann - 1, 3);
                    worksheet.MergeCells(rng1);
                    worksheet.MergeCells(rng2);
                    {
                        DevExpress.Spreadsheet.Formatting fmt3 = rngSpan.BeginUpdateFormatting();
                        fmt3.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
                        fmt3.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
                        rngSpan.EndUpdateFormatting(fmt3);
                        rng1.Value = label1;
                        rng2.Value = label2;
                    }
                }
                {
                    int colID = clmColumn.WrkSheetColumnNo;
                    foreach (var col in censusObj.ColumnLayouts[(int)censusType].Columns)
                    {
                        // When some census uses two header rows but this one uses one, each header
                        // cell is merged over rows 3 and 4 so all headers end on the same row.
                        if ((maxHeaderCt > 1) && (rwPos == 3))
                        {
                            var range3 = worksheet.Range.FromLTRB(colID, 3, colID, 4);
                            worksheet.MergeCells(range3);
                            DevExpress.Spreadsheet.Formatting fmt4 = range3.BeginUpdateFormatting();
                            fmt4.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
                            fmt4.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
                            range3.EndUpdateFormatting(fmt4);
                        }

                        var cell = worksheet.Cells[rwPos, colID];
                        cell.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
                        cell.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
                        // offset picks HeaderText[0] for single-level headers and the sub-label
                        // HeaderText[1] for two-level ones.
                        cell.Value = col.HeaderText[offset];
                        colID++;

                    }
                    maxRow = Math.Max(maxRow, rwPos);
                }
            }

            // Data and age-range labels start on the row below the deepest header row, 4 or 5.
            int censusRowTop = maxRow + 1;  // this is the row where census cells start
            // Create row identifiers (ages, date ranges, etc. legend on the left side)
            foreach (var item in ((EarlyCensusViewModel)DataContext).GetCensusYearRanges(censusType))
            {
                // Writes one age-range label per row in column A; when the loop ends, censusRowTop
                // is one past the last label row.
                var cell = worksheet.Cells[censusRowTop, 0];
                cell.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Left;
                cell.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
                cell.Value = item.YearRangeLabel;
                censusRowTop++;
            }

            // Data columns are placed by a running counter starting at column 1 and moving one
            // column per layout column across all censuses, not by WrkSheetColumnNo.
            int worksheetCol = 1;
            // Set when any census uses the 1820 template, which adds a footnote under the table.
            bool hasDoubleCountNote = false;  // use this to flag the last row with the note for the special template
            // Now comes the hard part - generating the date with any cell spans
            foreach (var censusObj in selectedObjects)
            {
                int RowOffset = maxRow + 1;

                if (censusObj.TemplateID == Common.Constants.US_1820_Census_Template)
                {
                    hasDoubleCountNote = true;
                }
                var colLayout = censusObj.ColumnLayouts[(int)censusType];
                foreach (var col in colLayout.Columns)
                {
                    foreach (var span in col.RowSpans)
                    {
                        // Each span writes its value into its top row, counted from the first data
                        // row.
                        var cell = worksheet.Cells[RowOffset + span.TopRow, worksheetCol];
                        if (span.Span > 1)
                        {
                            // Spans longer than one row are merged vertically, for example TopRow
                            // 2 and Span 3 covers data rows 2 to 4.
                            var cellRange = worksheet.Range.FromLTRB(worksheetCol, RowOffset + span.TopRow, worksheetCol, RowOffset + span.TopRow + span.Span - 1);
                            worksheet.MergeCells(cellRange);
                            DevExpress.Spreadsheet.Formatting fmt5 = cellRange.BeginUpdateFormatting();
                            fmt5.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
                            fmt5.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
                            cellRange.EndUpdateFormatting(fmt5);
                        }
                        else
                        {
                            cell.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
                            cell.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
                        }
                        cell.Value = span.Value;
                        // Cells whose data begins after the census year are shaded gray.
                        if (span.EarliestYear > censusObj.Year)
                        {
                            cell.Fill.BackgroundColor = Color.LightGray;
                        }

                        // Each data cell gets a comment holding the span's comment text, with an
                        // empty author.
                        worksheet.Comments.Add(cell, string.Empty, span.Comment);
                    }
                    // Data rows above the first span have no value in this column and are shaded
                    // gray, so TopRow 2 shades the first two data rows.
                    var topSpan = col.RowSpans[0];
                    if (topSpan.TopRow > 0)
                    {
                        for (int i = 0; i < topSpan.TopRow; i++)
                        {
                            worksheet.Cells[RowOffset + i, worksheetCol].Fill.BackgroundColor = Color.LightGray;
                        }
                    }
                    worksheetCol++;
                }
            }
            // _notesColumns marks, per sheet, where drops are allowed. The drag-over handler
            // refuses any cell to the left of it.
            _NotesColumn = worksheetCol;
            // The Notes column sits right after the last data column; drops must land at this
            // column or further right.
            _notesColumns[worksheet.Name] = worksheetCol;
            // Now adbd a column for notes.
            worksheet.Columns[worksheetCol].ColumnWidth = 900;
            var cellNotes = worksheet.Cells[0, worksheetCol];
            cellNotes.Value = "Notes";
            cellNotes.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Center;
            cellNotes.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Center;
            cellNotes.Font.Bold = true;
            // Notes formatting covers rows 1 through the last age-range row, with text wrapped and
            // aligned top-left.
            var rngColNotes = worksheet.Range.FromLTRB(worksheetCol, 1, worksheetCol, censusRowTop - 1);
            {
                var fmt9 = rngColNotes.BeginUpdateFormatting();
                fmt9.Alignment.WrapText = true;
                fmt9.Alignment.Horizontal = DevExpress.Spreadsheet.SpreadsheetHorizontalAlignment.Left;
                fmt9.Alignment.Vertical = DevExpress.Spreadsheet.SpreadsheetVerticalAlignment.Top;
                rngColNotes.EndUpdateFormatting(fmt9);
            }

            if (hasDoubleCountNote)
            {
                // The footnote goes in column A on the row just below the age ranges.
                worksheet.Cells[censusRowTop, 0].Value = "* Males age 16-18 would likely be reported twice.";
            }
            // Borders take in the whole table, from A1 through the Notes column and down to the
            // footnote row.
            var rngTotal = worksheet.Range.FromLTRB(0, 0, worksheetCol, censusRowTop);
            rngTotal.SetInsideBorders(Color.LightGray, BorderLineStyle.Thin);
            rngTotal.Borders.SetOutsideBorders(Color.Gray, BorderLineStyle.Medium);

            worksheet.Workbook.EndUpdate();
        }

        /// <summary>
        /// Commits the tree selections in the view model when the command allows it, then always
        /// rebuilds the workbook from the current SelectedObjects.
        /// </summary>
        private void ApplyButton_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (((EarlyCensusViewModel)DataContext).ApplySelectionsCommand.CanExecute(null))
            {
                ((EarlyCensusViewModel)DataContext).ApplySelectionsCommand.Execute(null);
            }
            DisplayCensusSpreadsheet();
        }

        /// <summary>
        /// Only single-record drags are allowed; the record's name is offered as plain string data
        /// for copying.
        /// </summary>
        private void FamilyTreeView_StartRecordDrag(object sender, StartRecordDragEventArgs e)
        {
            if (e.Records.Count() != 1)
            {
                e.AllowDrag = false;
                e.Handled = true;
                return;
            }
            DragItem = ((Fenvalix.Common.FamilyTreeViewModel)e.Records[0]).Name;

            e.AllowedEffects = System.Windows.DragDropEffects.Copy;

            e.Data = (new System.Windows.DataObject(System.Windows.DataFormats.StringFormat, DragItem));
            e.Handled = true;
        }

        /// <summary>
        /// The family tree refuses drops onto itself.
        /// </summary>
        private void FamilyTreeView_DragRecordOver(object sender, DragRecordOverEventArgs e)
        {
            e.Effects = System.Windows.DragDropEffects.None;
        }

        /// <summary>
        /// Accepts string drags only over cells in this sheet's Notes column or to its right, for
        /// example with Notes at column 11 a cell in column 5 is refused.
        /// </summary>
        private void CensusSpreadsheetControl_PreviewDragOver(object sender, System.Windows.DragEventArgs e)
        {
            if (!e.Data.GetDataPresent(typeof(string)))
            {
                e.Effects = System.Windows.DragDropEffects.None;
                return;
            }
            var cellpos = e.GetPosition(CensusSpreadsheetControl);
            var cell = CensusSpreadsheetControl.GetCellFromPoint(new System.Drawing.Point((int)cellpos.X, (int)cellpos.Y));
            int notesCol;
            // A sheet with no recorded Notes position falls back to the column of the last sheet
            // built.
            if ((cell == null) || (cell.ColumnIndex < (_notesColumns.TryGetValue(cell.Worksheet.Name, out notesCol) ? notesCol : _NotesColumn)))
            {
                e.Effects = System.Windows.DragDropEffects.None;
            }
            else
            {
                e.Effects = System.Windows.DragDropEffects.Copy;
            }
            e.Handled = true;
        }

        /// <summary>
        /// Drops the dragged string into the cell under the pointer: an empty cell takes the
        /// string, and a filled cell gets it appended on a new line, so "A" plus "B" becomes
        /// "A\nB".
        /// </summary>
        private void CensusSpreadsheetControl_PreviewDrop(object sender, System.Windows.DragEventArgs e)
        {
            var cellPos = e.GetPosition(CensusSpreadsheetControl);
            var cell = CensusSpreadsheetControl.GetCellFromPoint(new System.Drawing.Point((int)cellPos.X, (int)cellPos.Y));
            if (cell != null)
            {
                if (e.Data.GetDataPresent(typeof(string)))
                {
                    string value = cell.Value.TextValue;
                    if (string.IsNullOrEmpty(value))
                    {
                        cell.SetValue(e.Data.GetData(typeof(string)));
                    }
                    else
                    {
                        string holder = e.Data.GetData(typeof(string)).ToString();
                        value = value + "\n" + holder;
                        cell.Value = value;
                    }
                }
            }
            // Marked handled so the spreadsheet control does not also process the drop.
            e.Handled = true;
        }

        /// <summary>
        /// Marks the drag as finished so the tree does not apply its own drop handling to the
        /// record.
        /// </summary>
        private void FamilyTreeView_CompleteRecordDragDrop(object sender, CompleteRecordDragDropEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Exports the whole workbook to a PDF chosen by the user, remembers its folder for the
        /// next export and then opens the file.
        /// </summary>
        private void PdfExportButton_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            var dlg = new DevExpress.Xpf.Dialogs.DXSaveFileDialog();
            dlg.AddExtension = true;
            dlg.Title = "Select file to export as pdf:";
            dlg.DefaultExt = "pdf";
            dlg.OverwritePrompt = true;
            dlg.ValidateNames = true;
            dlg.Filter = "Adobe Acrobat files (*.pdf)|*.pdf";
            dlg.InitialDirectory = ((EarlyCensusViewModel)DataContext).GetStartingExportPath();
            if (dlg.ShowDialog() == true)
            {
                string fileName = dlg.FileName;
                var wb = CensusSpreadsheetControl.Document;
                // FileMode.Create overwrites an existing file, which the dialog has already
                // confirmed through OverwritePrompt.
                using (var stream = new System.IO.FileStream(fileName, System.IO.FileMode.Create))
                {
                    wb.ExportToPdf(stream);
                    ((EarlyCensusViewModel)DataContext).SaveLastExportPath(System.IO.Path.GetDirectoryName(fileName));
                }
                System.Diagnostics.Process.Start(fileName);
            }
        }

        /// <summary>
        /// Saves the workbook to the chosen xlsx path, remembers the folder and opens the saved
        /// file.
        /// </summary>
        private void WBSaveAsButton_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            var dlg = new DevExpress.Xpf.Dialogs.DXSaveFileDialog();
            dlg.AddExtension = true;
            dlg.Title = "Select file to Save as MS Excel Spreadsheet:";
            dlg.DefaultExt = "xlsx";
            dlg.OverwritePrompt = true;
            dlg.ValidateNames = true;
            dlg.Filter = "Microsoft Excel Worksheet (*.xlsx)|*.xlsx";
            dlg.InitialDirectory = ((EarlyCensusViewModel)DataContext).GetStartingExportPath();
            if (dlg.ShowDialog() == true)
            {
                string fileName = dlg.FileName;
                CensusSpreadsheetControl.SaveDocument(fileName);
                ((EarlyCensusViewModel)DataContext).SaveLastExportPath(System.IO.Path.GetDirectoryName(fileName));
                System.Diagnostics.Process.Start(fileName);
            }
        }

        /// <summary>
        /// Clears the selections through the view model when the command allows it, then refreshes
        /// the tree to show the change; the spreadsheet itself is left as it is.
        /// </summary>
        private void ClearButton_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (((EarlyCensusViewModel)DataContext).ClearSelectionsCommand.CanExecute(null))
            {
                ((EarlyCensusViewModel)DataContext).ClearSelectionsCommand.Execute(null);
            }
            CensusTree.RefreshData();
        }
    }
}
