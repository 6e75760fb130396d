/*
 * Fills DevExpress spreadsheet worksheets with subject detail records. The form path adds one
 * "Subject Details" sheet and keeps the visible fields whose subject type occurs in the data. It
 * writes their captions on row 0 and one row per record. Each column's Name is tagged with a
 * three-letter type prefix plus the field key, and the data loop strips that prefix off again to
 * read record values. The grid path makes one worksheet per banded page and passes each page to
 * FillWorksheetGridPage with its own field-name-to-column dictionary. BuildHeaders and
 * GetHeaderRowHeights walk the nested header band tree used for those pages.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Spreadsheet;
using DevExpress.XtraReports.UI;
using System;
using System.Collections.Generic;
using System.Linq;
namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        private void BuildWorkbookFromDocDetailsForm(DevExpress.Spreadsheet.Workbook workbook, DynDataSet detailsData, FieldSetModelVM detailsFieldSet)
        {
            // Nothing in this method changes firstRun, so it never filters out a field in the loop
            // below.
            bool firstRun = true;
            workbook.Worksheets.Add();
            Worksheet worksheet = workbook.Worksheets[workbook.Worksheets.Count - 1];
            worksheet.Name = "Subject Details";
            // ALL starts as true, so fields marked for every subject type are always kept. The
            // other types become true only if at least one record carries them. For example,
            // records of Person and Ship keep ALL, Person and Ship fields and drop Business,
            // Building and Artifact fields.
            Dictionary<ESubjectType, bool> subjectTypeUsage = new Dictionary<ESubjectType, bool>();
            subjectTypeUsage.Add(ESubjectType.ALL, true);
            subjectTypeUsage.Add(ESubjectType.Person, false);
            subjectTypeUsage.Add(ESubjectType.Business, false);
            subjectTypeUsage.Add(ESubjectType.Building, false);
            subjectTypeUsage.Add(ESubjectType.Ship, false);
            subjectTypeUsage.Add(ESubjectType.Artifact, false);
            foreach (dynamic d in detailsData.Records)
            {
                // The record value is unboxed as long before the enum cast, so SubjectType must
                // arrive as a long.
                ESubjectType subjectType = (ESubjectType)((long)d.SubjectType);
                if (subjectType > ESubjectType.ALL)
                {
                    subjectTypeUsage[subjectType] = true;
                }
            }
            List<FieldModelVM> fields = new List<FieldModelVM>();
            int fieldTracker = 0;
            foreach (FieldModelVM field in detailsFieldSet.Fields)
            {
                string infoDescCode = field.INFODESCCODE.ToString();
                // The dictionary indexer throws if a field's SUBJECTTYPE is not one of the keys
                // added above.
                if (firstRun & field.ISVISIBLE & subjectTypeUsage[(ESubjectType)field.SUBJECTTYPE])
                {
                    fields.Add(field);
                    // The prefix records the value type, and the data loop removes its first three
                    // characters to get back INFODESCCODE as the record key. A value type outside
                    // these cases leaves the column unnamed. Date, DateTime and LookupIndex all
                    // share the TFN prefix.
                    switch (field.VALUETYPE)
                    {
                        case EInfoValueType.String:
                            worksheet.Columns[fieldTracker].Name = "SFN" + infoDescCode;
                            break;
                        case EInfoValueType.Integer:
                            worksheet.Columns[fieldTracker].Name = "IFN" + infoDescCode;
                            break;
                        case EInfoValueType.Decimal:
                            worksheet.Columns[fieldTracker].Name = "DFN" + infoDescCode;
                            break;
                        case EInfoValueType.Boolean:
                            worksheet.Columns[fieldTracker].Name = "BFN" + infoDescCode;
                            break;
                        case EInfoValueType.Date:
                            worksheet.Columns[fieldTracker].Name = "TFN" + infoDescCode;
                            break;
                        case EInfoValueType.DateTime:
                            worksheet.Columns[fieldTracker].Name = "TFN" + infoDescCode;
                            break;
                        case EInfoValueType.LookupIndex:
                            worksheet.Columns[fieldTracker].Name = "TFN" + infoDescCode;
                            break;
                        case EInfoValueType.Memo:
                            worksheet.Columns[fieldTracker].Name = "XFN" + infoDescCode;
                            break;
                    }
                    // Captions go on row 0 with colons removed, for example "Name:" becomes
                    // "Name". fieldTracker keeps kept fields contiguous, so column i always
                    // matches fields[i].
                    worksheet.Cells[0, fieldTracker].Value = field.HEADERLABEL.Replace(":", "");
                    fieldTracker++;
                }
            }
            int dataRowCount = 0;
            foreach (dynamic item in detailsData.Records)
            {
                // Incrementing first makes the first record land on row 1, directly under the
                // captions.
                dataRowCount++;
                for (int fieldIndex = 0; fieldIndex < fields.Count; fieldIndex++)
                {
                    string fieldName = worksheet.Columns[fieldIndex].Name.Substring(3);
                    switch (fields[fieldIndex].VALUETYPE)
                    {
                        case EInfoValueType.String:
                        case EInfoValueType.Integer:
                        case EInfoValueType.Decimal:
                        case EInfoValueType.Date:
                        case EInfoValueType.LookupIndex:
                            // A null value leaves the cell empty through the null-conditional
                            // ToString.
                            worksheet.Cells[dataRowCount, fieldIndex].Value = item[fieldName]?.ToString();
                            break;
                        case EInfoValueType.Boolean:
                            dynamic valueObject = item[fieldName];
                            string tempValue = string.Empty;
                            // String values are matched case-insensitively. "1" and "Yes" give
                            // "X", while "0", "no" and any other text leave the cell empty.
                            if (valueObject is string)
                            {
                                switch (valueObject.ToLower())
                                {
                                    case "1":
                                    case "yes":
                                        tempValue = "X";
                                        break;
                                    case "0":
                                    case "no":
                                        tempValue = "";
                                        break;
                                }
                            }
                            else
                            {
                                // Non-string values are cast to bool?, and null counts as false.
                                // The cell shows "X" for true and nothing otherwise.
                                tempValue = ((bool?)item[fieldName] ?? false) ? "X" : "";
                            }

                            worksheet.Cells[dataRowCount, fieldIndex].Value = tempValue;
                            break;
                        case EInfoValueType.DateTime:
                            // The unboxing cast needs a non-null DateTime. The cell keeps the date
                            // value instead of text.
                            worksheet.Cells[dataRowCount, fieldIndex].Value = (DateTime)item[fieldName];
                            break;
                        case EInfoValueType.Memo:
                            // Memo columns get a caption but no content.
                            worksheet.Cells[dataRowCount, fieldIndex].Value = string.Empty;
                            break;
                    }
                }
            }

            int count = 0;
            foreach (FieldModelVM field in fields)
            {
                // Centered columns and all Boolean columns are centered over data rows 1 to
                // dataRowCount. count follows the same order as the column indexes used when
                // writing headers.
                if (field.TEXTALIGN == System.Windows.TextAlignment.Center || field.VALUETYPE == EInfoValueType.Boolean)
                {
                    worksheet.GetDataRange();
                    CellRange range = worksheet.Range.FromLTRB(count, 1, count, dataRowCount);
                    Formatting cellFormatting = range.BeginUpdateFormatting();
                    cellFormatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
                    range.EndUpdateFormatting(cellFormatting);
                }
                count++;
            }

            //Set subsequent formatting            
            CellRange headerRange = worksheet.Range.FromLTRB(0, 0, fields.Count - 1, 0);
            // The caption row gets a small wrapped, centered font and medium black borders. The
            // columns are then auto-fitted over the same span.
            Formatting formatting = headerRange.BeginUpdateFormatting();
            formatting.Font.Size = 9;
            formatting.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center;
            formatting.Alignment.Vertical = SpreadsheetVerticalAlignment.Center;
            formatting.Alignment.WrapText = true;
            formatting.Borders.SetAllBorders(System.Drawing.Color.Black, BorderLineStyle.Medium);

            headerRange.EndUpdateFormatting(formatting);
            worksheet.Columns.AutoFit(0, fields.Count - 1);
        }

        private void BuildWorkbookFromDocDetailsGrid(DevExpress.Spreadsheet.Workbook workbook, DynDataSet docDetails, BandHeaderBlockVM headerBlock)
        {
            List<Dictionary<string, int>> listDicts = new List<Dictionary<string, int>>();
            // A suffix is added to sheet names only when there are two or more pages. For example,
            // three pages give "Subject Details1" to "Subject Details3", and a single page stays
            // "Subject Details".
            bool multiPages = headerBlock.BandedPages.Count > 1;

            // i starts at 1, so page i-1 goes to worksheet index i and index 0 is not touched. A
            // sheet is added only when index i does not exist yet. For example, a workbook with
            // one sheet and two pages gains sheets at indexes 1 and 2.
            for (int i = 1; i < headerBlock.BandedPages.Count + 1; i++)
            {
                if (i >= workbook.Worksheets.Count)
                {
                    workbook.Worksheets.Add();
                }

                if (multiPages)
                {
                    // The name is set on the last worksheet in the collection, which is sheet i
                    // when the add above just ran.
                    workbook.Worksheets[workbook.Worksheets.Count - 1].Name = string.Format("Subject Details{0}", i.ToString());
                }
                else
                {
                    workbook.Worksheets[workbook.Worksheets.Count - 1].Name = "Subject Details";
                }
                // Each page gets a new dictionary, so the same field name can map to different
                // columns on different pages.
                listDicts.Add(new Dictionary<string, int>());
                FillWorksheetGridPage(workbook.Worksheets[i], headerBlock.BandedPages[i - 1], docDetails, listDicts[i - 1]);
            }
        }

        /// <summary>
        /// Builds the headers recursively. colIndex is shared by reference, so sibling bands are
        /// laid out left to right, each starting where the previous one ended. Each nesting level
        /// with a nonzero height moves rowIndex down one row. Column captions always go on
        /// baseRowIndex.
        /// </summary>
        private List<FenvalixTemplateColumnVM> BuildHeaders(Worksheet worksheet, FenvalixTemplateHeaderBandVM headerband, int baseRowIndex, int rowIndex, int TopOverwriteRow, Dictionary<string, int> fieldNameDict, ref int colIndex)
        {
            List<FenvalixTemplateColumnVM> returnedColumns = new List<FenvalixTemplateColumnVM>();
            bool noHeaderText = string.IsNullOrEmpty(headerband.HeaderText.Trim());
            if (!noHeaderText)
            {
                // TopOverwriteRow is passed by value, so raising it affects only this band and its
                // descendants. A band with caption text sets it to one row below the deeper of
                // itself and its current value. For example, at rowIndex 0 with TopOverwriteRow 0
                // it becomes 1.
                TopOverwriteRow = Math.Max(TopOverwriteRow, rowIndex) + 1;
            }
            if (headerband.ChildBands != null && headerband.ChildBands.Count > 0)
            {
                int beginningIndex = colIndex;
                foreach (FenvalixTemplateHeaderBandVM childHeaderband in headerband.ChildBands)
                {
                    // Children go one row lower only when this band has a visible height. Bands
                    // with zero height share their parent's row.
                    returnedColumns.AddRange(BuildHeaders(worksheet, childHeaderband, baseRowIndex, rowIndex + (headerband.HeaderHeight > 0 ? 1 : 0), TopOverwriteRow, fieldNameDict, ref colIndex));
                }
                // The band caption is written and merged only when the children together span two
                // or more columns. beginningIndex is taken before recursion, so the merge covers
                // every column the children added.
                if (headerband.HeaderHeight > 0 && beginningIndex < colIndex - 1 && !noHeaderText)
                {
                    worksheet.Cells[rowIndex, beginningIndex].Value = headerband.HeaderText;
                    worksheet.MergeCells(worksheet.Range.FromLTRB(beginningIndex, rowIndex, colIndex - 1, rowIndex));
                }
            }
            if (headerband.ChildColumns != null && headerband.ChildColumns.Count > 0)
            {
                int beginningIndex = colIndex;
                foreach (FenvalixTemplateColumnVM childColumn in headerband.ChildColumns)
                {
                    returnedColumns.Add(childColumn);
                    // Dictionary.Add throws if two columns on the same page share a FieldName.
                    fieldNameDict.Add(childColumn.FieldName, colIndex);
                    worksheet.Columns[colIndex].Width = childColumn.ColumnWidth / 92;
                    worksheet.Cells[baseRowIndex, colIndex].Value = childColumn.HeaderText;
                    switch (childColumn.ValueType)
                    {
                        case EInfoValueType.String:
                            worksheet.Columns[colIndex].Name = "SFN" + childColumn.FieldName;
                            break;
                        case EInfoValueType.Integer:
                            worksheet.Columns[colIndex].Name = "IFN" + childColumn.FieldName;
                            break;
                        case EInfoValueType.Decimal:
                            worksheet.Columns[colIndex].Name = "DFN" + childColumn.FieldName;
                            break;
                        case EInfoValueType.Boolean:
                            worksheet.Columns[colIndex].Name = "BFN" + childColumn.FieldName;
                            break;
                        case EInfoValueType.Date:
                            worksheet.Columns[colIndex].Name = "TFN" + childColumn.FieldName;
                            break;
                        case EInfoValueType.DateTime:
                            worksheet.Columns[colIndex].Name = "TFN" + childColumn.FieldName;
                            break;
                        case EInfoValueType.LookupIndex:
                            worksheet.Columns[colIndex].Name = "TFN" + childColumn.FieldName;
                            break;
                        case EInfoValueType.Memo:
                            worksheet.Columns[colIndex].Name = "XFN" + childColumn.FieldName;
                            break;
                    }
                    // A nonzero angle is negated before it is used as the cell rotation.
                    if (childColumn.HeaderAngle != 0)
                    {
                        Cell localCell = worksheet.Cells[baseRowIndex, colIndex];
                        Formatting localformatting = localCell.BeginUpdateFormatting();
                        localformatting.Alignment.RotationAngle = (int)childColumn.HeaderAngle * -1;
                        localCell.EndUpdateFormatting(localformatting);
                    }
                    // A column taller than its base height is merged vertically from
                    // TopOverwriteRow down to the caption row. It fills the rows that have no band
                    // caption above it.
                    if (childColumn.ExtendedHeight > childColumn.BaseHeight)
                    {
                        worksheet.MergeCells(worksheet.Range.FromLTRB(colIndex, TopOverwriteRow, colIndex, baseRowIndex));
                    }
                    colIndex++;
                }

                //Horizontal merging for column headers
                if (headerband.HeaderHeight > 0 && beginningIndex <= colIndex - 1 && !string.IsNullOrEmpty(headerband.HeaderText.Trim()) && !noHeaderText)
                {
                    worksheet.Cells[rowIndex, beginningIndex].Value = headerband.HeaderText;
                }
                if (headerband.HeaderHeight > 0 && beginningIndex < colIndex - 1 && !noHeaderText)
                {
                    worksheet.MergeCells(worksheet.Range.FromLTRB(beginningIndex, rowIndex, colIndex - 1, rowIndex));
                }
            }
            // Columns come back in left-to-right order, including those of all descendant bands.
            return returnedColumns;
        }

        private List<double> GetHeaderRowHeights(FenvalixTemplateHeaderBandVM headerband, List<double> rowHeights = null)
        {
            if (rowHeights == null)
            {
                rowHeights = new List<double>();
            }
            // One height is added per nesting level, and only the first child band is followed at
            // each level. For example, a band of height 20 whose first child has height 15 and no
            // children gives [20, 15].
            rowHeights.Add(headerband.HeaderHeight);
            if (headerband.ChildBands != null && headerband.ChildBands.Count > 0)
            {
                rowHeights = GetHeaderRowHeights(headerband.ChildBands[0], rowHeights);
            }
            return rowHeights;

        }
    }
}
