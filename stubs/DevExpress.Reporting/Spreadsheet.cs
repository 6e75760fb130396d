// Stands in for the DevExpress spreadsheet document API (not served here): hands the workbook, its sheets, cell values,
// column widths, row heights, ranges and merging, pictures, formatting, page setup and saving to .xlsx on to ClosedXML.
// Printing and PDF export stay plain stand-ins (a device and a renderer). Rows and columns count from 0, as the callers do.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using ClosedXML.Excel;

namespace DevExpress.Spreadsheet
{
    public enum DocumentFormat { Undefined, Xlsx, Xls }
    public enum PageOrientation { Default, Portrait, Landscape }
    public enum ErrorsPrintMode { Displayed, Blank, Dash, NA }
    public enum SpreadsheetHorizontalAlignment { General, Left, Center, Right, Fill, Justify, CenterContinuous, Distributed }
    public enum SpreadsheetVerticalAlignment { Top, Center, Bottom, Justify, Distributed }
    public enum BorderLineStyle { None, Thin, Medium, Dashed, Dotted, Thick, Double, Hair }
    public enum SpreadsheetFontStyle { Regular, Bold, Italic, BoldItalic }
    public class Margins { public float Left { get; set; } public float Right { get; set; } public float Top { get; set; } public float Bottom { get; set; } }

    public class WorksheetView
    {
        readonly IXLPageSetup page;
        readonly IXLWorksheet sheet;
        internal WorksheetView(IXLWorksheet sheet) { this.sheet = sheet; page = sheet.PageSetup; }
        public PageOrientation Orientation
        {
            get => page.PageOrientation == XLPageOrientation.Landscape ? PageOrientation.Landscape : page.PageOrientation == XLPageOrientation.Portrait ? PageOrientation.Portrait : PageOrientation.Default;
            set => page.PageOrientation = value == PageOrientation.Landscape ? XLPageOrientation.Landscape : value == PageOrientation.Portrait ? XLPageOrientation.Portrait : XLPageOrientation.Default;
        }
        public bool ShowHeadings { get => sheet.ShowRowColHeaders; set => sheet.ShowRowColHeaders = value; }
        // The paper kinds are numbered as Windows numbers them, as are ClosedXML's paper sizes.
        public Drawing.Printing.DXPaperKind PaperKind
        {
            get => (Drawing.Printing.DXPaperKind)(int)page.PaperSize;
            set { if (Enum.IsDefined(typeof(XLPaperSize), (int)value)) page.PaperSize = (XLPaperSize)(int)value; }
        }
        /// <summary>
        /// Margins is a new object tied to nothing, so values set on it never reach the sheet's
        /// page setup or the saved file. In DevExpress they set the printed page margins.
        /// </summary>
        public Margins Margins { get; } = new Margins();
    }

    public class WorksheetPrintOptions
    {
        readonly IXLPageSetup page;
        bool fitToPage;
        internal WorksheetPrintOptions(IXLWorksheet sheet) { page = sheet.PageSetup; }
        public bool BlackAndWhite { get => page.BlackAndWhite; set => page.BlackAndWhite = value; }
        public bool PrintGridlines { get => page.ShowGridlines; set => page.ShowGridlines = value; }
        /// <summary>
        /// FitToPage only keeps a flag, and clearing it sets the scale back to 100%. FitToWidth and
        /// FitToHeight take effect as soon as they are set, whereas DevExpress applies them only
        /// while FitToPage is true.
        /// </summary>
        public bool FitToPage { get => fitToPage; set { fitToPage = value; if (!value) page.AdjustTo(100); } }
        public int FitToWidth { get => page.PagesWide; set => page.PagesWide = value; }
        public int FitToHeight { get => page.PagesTall; set => page.PagesTall = value; }
        public ErrorsPrintMode ErrorsPrintMode
        {
            get => (ErrorsPrintMode)Enum.Parse(typeof(ErrorsPrintMode), page.PrintErrorValue.ToString());
            set => page.PrintErrorValue = (XLPrintErrorValues)Enum.Parse(typeof(XLPrintErrorValues), value.ToString());
        }
    }

    public struct CellValue
    {
        readonly object value;
        CellValue(object v) { value = v; }
        public static CellValue FromObject(object value) => new CellValue(value);
        public static implicit operator CellValue(string v) => new CellValue(v);
        public static implicit operator CellValue(double v) => new CellValue(v);
        public static implicit operator CellValue(DateTime v) => new CellValue(v);
        public static implicit operator CellValue(bool v) => new CellValue(v);
        public string TextValue => value as string;
        public override string ToString() => value?.ToString() ?? "";

        internal XLCellValue ToXL()
        {
            switch (value)
            {
                case null: return Blank.Value;
                case string s: return s;
                case bool b: return b;
                case DateTime d: return d;
                case TimeSpan t: return t;
                case Enum e: return e.ToString();
                case IConvertible c when c.GetTypeCode() >= TypeCode.SByte && c.GetTypeCode() <= TypeCode.Decimal: return c.ToDouble(CultureInfo.InvariantCulture);
                default: return value.ToString();
            }
        }

        internal static CellValue FromXL(XLCellValue v)
        {
            if (v.IsBlank) return new CellValue(null);
            if (v.IsBoolean) return v.GetBoolean();
            if (v.IsNumber) return v.GetNumber();
            if (v.IsText) return v.GetText();
            if (v.IsDateTime) return v.GetDateTime();
            return new CellValue(v.ToString(CultureInfo.InvariantCulture));
        }
    }

    static class XLMap
    {
        internal static XLColor Color(Color c) => XLColor.FromArgb(c.ToArgb());
        internal static Color Color(XLColor c) => c.ColorType == XLColorType.Color ? System.Drawing.Color.FromArgb(c.Color.ToArgb()) : System.Drawing.Color.Empty;
        internal static T Same<T>(Enum value) => (T)Enum.Parse(typeof(T), value.ToString());
    }

    public class SpreadsheetFont
    {
        readonly Func<IXLStyle> style;
        internal SpreadsheetFont(Func<IXLStyle> style) { this.style = style; }
        IXLFont F => style().Font;
        public double Size { get => F.FontSize; set => F.FontSize = value; }
        public string Name { get => F.FontName; set => F.FontName = value; }
        public bool Bold { get => F.Bold; set => F.Bold = value; }
        public bool Italic { get => F.Italic; set => F.Italic = value; }
        public Color Color { get => XLMap.Color(F.FontColor); set => F.FontColor = XLMap.Color(value); }
        public SpreadsheetFontStyle FontStyle
        {
            get => Bold ? (Italic ? SpreadsheetFontStyle.BoldItalic : SpreadsheetFontStyle.Bold) : (Italic ? SpreadsheetFontStyle.Italic : SpreadsheetFontStyle.Regular);
            set { Bold = value == SpreadsheetFontStyle.Bold || value == SpreadsheetFontStyle.BoldItalic; Italic = value == SpreadsheetFontStyle.Italic || value == SpreadsheetFontStyle.BoldItalic; }
        }
    }

    public class Alignment
    {
        readonly Func<IXLStyle> style;
        internal Alignment(Func<IXLStyle> style) { this.style = style; }
        IXLAlignment A => style().Alignment;
        public SpreadsheetHorizontalAlignment Horizontal { get => XLMap.Same<SpreadsheetHorizontalAlignment>(A.Horizontal); set => A.Horizontal = XLMap.Same<XLAlignmentHorizontalValues>(value); }
        public SpreadsheetVerticalAlignment Vertical { get => XLMap.Same<SpreadsheetVerticalAlignment>(A.Vertical); set => A.Vertical = XLMap.Same<XLAlignmentVerticalValues>(value); }
        public bool WrapText { get => A.WrapText; set => A.WrapText = value; }
        // Degrees from -90 to 90, counter-clockwise positive.
        public int RotationAngle { get => A.TextRotation; set => A.TextRotation = value; }
    }

    public class Border
    {
        readonly Func<IXLStyle> style;
        readonly string side;
        internal Border(Func<IXLStyle> style, string side) { this.style = style; this.side = side; }
        public BorderLineStyle LineStyle
        {
            get
            {
                var b = style().Border;
                return XLMap.Same<BorderLineStyle>(side == "Top" ? b.TopBorder : side == "Bottom" ? b.BottomBorder : side == "Left" ? b.LeftBorder : b.RightBorder);
            }
            set
            {
                var b = style().Border;
                var v = XLMap.Same<XLBorderStyleValues>(value);
                if (side == "Top") b.TopBorder = v; else if (side == "Bottom") b.BottomBorder = v; else if (side == "Left") b.LeftBorder = v; else b.RightBorder = v;
            }
        }
        public Color Color
        {
            get
            {
                var b = style().Border;
                return XLMap.Color(side == "Top" ? b.TopBorderColor : side == "Bottom" ? b.BottomBorderColor : side == "Left" ? b.LeftBorderColor : b.RightBorderColor);
            }
            set
            {
                var b = style().Border;
                var c = XLMap.Color(value);
                if (side == "Top") b.TopBorderColor = c; else if (side == "Bottom") b.BottomBorderColor = c; else if (side == "Left") b.LeftBorderColor = c; else b.RightBorderColor = c;
            }
        }
    }

    public class Borders
    {
        readonly Func<IXLStyle> style;
        internal Borders(Func<IXLStyle> style)
        {
            this.style = style;
            TopBorder = new Border(style, "Top"); BottomBorder = new Border(style, "Bottom"); LeftBorder = new Border(style, "Left"); RightBorder = new Border(style, "Right");
        }
        public Border TopBorder { get; }
        public Border BottomBorder { get; }
        public Border LeftBorder { get; }
        public Border RightBorder { get; }
        public void SetAllBorders(Color color, BorderLineStyle style) { SetOutsideBorders(color, style); SetInsideBorders(color, style); }
        public void SetOutsideBorders(Color color, BorderLineStyle style)
        {
            var b = this.style().Border;
            b.OutsideBorder = XLMap.Same<XLBorderStyleValues>(style);
            b.OutsideBorderColor = XLMap.Color(color);
        }
        internal void SetInsideBorders(Color color, BorderLineStyle style)
        {
            var b = this.style().Border;
            b.InsideBorder = XLMap.Same<XLBorderStyleValues>(style);
            b.InsideBorderColor = XLMap.Color(color);
        }
    }

    public class Fill
    {
        readonly Func<IXLStyle> style;
        internal Fill(Func<IXLStyle> style) { this.style = style; }
        public Color BackgroundColor { get => XLMap.Color(style().Fill.BackgroundColor); set => style().Fill.BackgroundColor = XLMap.Color(value); }
    }

    // The formatting of a range applies as it is set; EndUpdateFormatting has nothing left to do.
    public class Formatting
    {
        internal Formatting(Func<IXLStyle> style) { Alignment = new Alignment(style); Font = new SpreadsheetFont(style); Borders = new Borders(style); }
        public Alignment Alignment { get; }
        public SpreadsheetFont Font { get; }
        public Borders Borders { get; }
    }

    public class CellRange
    {
        internal readonly Worksheet Sheet;
        internal readonly IXLRange XL;
        string name;

        internal CellRange(Worksheet sheet, IXLRange range)
        {
            Sheet = sheet;
            XL = range;
            Fill = new Fill(() => XLStyle);
            Font = new SpreadsheetFont(() => XLStyle);
            Alignment = new Alignment(() => XLStyle);
            Borders = new Borders(() => XLStyle);
        }

        internal virtual IXLStyle XLStyle => XL.Style;
        int FirstColumn => XL.RangeAddress.FirstAddress.ColumnNumber;
        int LastColumn => XL.RangeAddress.LastAddress.ColumnNumber;
        int FirstRow => XL.RangeAddress.FirstAddress.RowNumber;
        int LastRow => XL.RangeAddress.LastAddress.RowNumber;

        public CellValue Value { get => CellValue.FromXL(XL.FirstCell().Value); set => XL.Value = value.ToXL(); }
        public Color FillColor { get => Fill.BackgroundColor; set => Fill.BackgroundColor = value; }
        public Fill Fill { get; }
        public Worksheet Worksheet => Sheet;
        public int ColumnIndex => FirstColumn - 1;
        public void SetValue(object value) => Value = CellValue.FromObject(value);
        // A name given to a range is a defined name of its sheet.
        public string Name { get => name; set { name = value; XL.AddToNamed(value, XLScope.Worksheet); } }
        public double ColumnWidth
        {
            get => Sheet.WidthFromChars(Sheet.XL.Column(FirstColumn).Width);
            set { for (int c = FirstColumn; c <= LastColumn; c++) Sheet.XL.Column(c).Width = Sheet.CharsFromWidth(value); }
        }
        public double RowHeight
        {
            get => Sheet.FromPoints(Sheet.XL.Row(FirstRow).Height);
            set { for (int r = FirstRow; r <= LastRow; r++) Sheet.XL.Row(r).Height = Sheet.ToPoints(value); }
        }
        public int ColumnCount => XL.ColumnCount();
        public int RowCount => XL.RowCount();
        public SpreadsheetFont Font { get; }
        public Alignment Alignment { get; }
        public Borders Borders { get; }
        public Cell this[int row, int column] => new Cell(Sheet, XL.Cell(row + 1, column + 1));
        public Cell this[string reference] => new Cell(Sheet, XL.Cell(reference));
        public Formatting BeginUpdateFormatting() => new Formatting(() => XLStyle);
        public void EndUpdateFormatting(Formatting formatting) { }
        public string GetReferenceA1() => XL.RangeAddress.ToStringRelative();
        public void SetInsideBorders(Color color, BorderLineStyle style) => Borders.SetInsideBorders(color, style);
    }

    public class Cell : CellRange
    {
        internal readonly IXLCell XLCell;
        internal Cell(Worksheet sheet, IXLCell cell) : base(sheet, cell.AsRange()) { XLCell = cell; }
        internal override IXLStyle XLStyle => XLCell.Style;
    }

    public class Column : CellRange
    {
        readonly IXLColumn column;
        internal Column(Worksheet sheet, IXLColumn column) : base(sheet, column.AsRange()) { this.column = column; }
        internal override IXLStyle XLStyle => column.Style;
        public double Width { get => ColumnWidth; set => ColumnWidth = value; }
        public bool Visible { get => !column.IsHidden; set { if (value) column.Unhide(); else column.Hide(); } }
    }

    public class Row : CellRange
    {
        readonly IXLRow row;
        internal Row(Worksheet sheet, IXLRow row) : base(sheet, row.AsRange()) { this.row = row; }
        internal override IXLStyle XLStyle => row.Style;
        public double Height { get => RowHeight; set => RowHeight = value; }
        public void AutoFit() => row.AdjustToContents();
    }

    // Every cell of a sheet: its formatting is the sheet's.
    class SheetCells : CellRange
    {
        internal SheetCells(Worksheet sheet) : base(sheet, sheet.XL.Range(1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber)) { }
        internal override IXLStyle XLStyle => Sheet.XL.Style;
    }

    public class ColumnCollection
    {
        readonly Worksheet sheet;
        internal ColumnCollection(Worksheet sheet) { this.sheet = sheet; }
        public Column this[int index] => new Column(sheet, sheet.XL.Column(index + 1));
        public Column this[string name] => new Column(sheet, sheet.XL.Column(name));
        public void AutoFit(int first, int last) { if (last >= first) sheet.XL.Columns(first + 1, last + 1).AdjustToContents(); }
    }

    public class RowCollection
    {
        readonly Worksheet sheet;
        internal RowCollection(Worksheet sheet) { this.sheet = sheet; }
        public Row this[int index] => new Row(sheet, sheet.XL.Row(index + 1));
    }

    public class RangeProvider
    {
        readonly Worksheet sheet;
        internal RangeProvider(Worksheet sheet) { this.sheet = sheet; }
        public CellRange FromLTRB(int left, int top, int right, int bottom) => new CellRange(sheet, sheet.XL.Range(top + 1, left + 1, bottom + 1, right + 1));
        public CellRange this[string reference] => new CellRange(sheet, sheet.XL.Range(reference));
    }

    public class DefinedNameCollection
    {
        readonly Worksheet sheet;
        internal DefinedNameCollection(Worksheet sheet) { this.sheet = sheet; }
        // _xlnm.Print_Area is the sheet's print area; "Sheet!A1:B2" refers to cells of a sheet.
        public void Add(string name, string refersTo)
        {
            string range = refersTo.Substring(refersTo.LastIndexOf('!') + 1);
            if (name == "_xlnm.Print_Area")
            {
                sheet.XL.PageSetup.PrintAreas.Clear();
                sheet.XL.PageSetup.PrintAreas.Add(range);
            }
            else sheet.XL.Range(range).AddToNamed(name, XLScope.Worksheet);
        }
    }

    public class SpreadsheetImageSource
    {
        internal byte[] Data;
        public static SpreadsheetImageSource FromStream(Stream stream)
        {
            var copy = new MemoryStream();
            stream.CopyTo(copy);
            return new SpreadsheetImageSource { Data = copy.ToArray() };
        }
    }

    public class Picture
    {
        internal Picture(ClosedXML.Excel.Drawings.IXLPicture picture) { XL = picture; }
        internal readonly ClosedXML.Excel.Drawings.IXLPicture XL;
    }

    public class PictureCollection
    {
        readonly Worksheet sheet;
        internal PictureCollection(Worksheet sheet) { this.sheet = sheet; }
        // The picture is placed at the first cell of the target and sized to fit its cells.
        public Picture AddPicture(SpreadsheetImageSource image, CellRange targetCell, bool lockAspectRatio)
        {
            var picture = sheet.XL.AddPicture(new MemoryStream(image.Data)).MoveTo(targetCell.XL.FirstCell());
            double width = 0, height = 0;
            for (int c = targetCell.XL.RangeAddress.FirstAddress.ColumnNumber; c <= targetCell.XL.RangeAddress.LastAddress.ColumnNumber; c++)
                width += sheet.XL.Column(c).Width * 7 + 5;
            for (int r = targetCell.XL.RangeAddress.FirstAddress.RowNumber; r <= targetCell.XL.RangeAddress.LastAddress.RowNumber; r++)
                height += sheet.XL.Row(r).Height * 96 / 72;
            if (lockAspectRatio)
            {
                double scale = Math.Min(width / picture.Width, height / picture.Height);
                width = picture.Width * scale;
                height = picture.Height * scale;
            }
            picture.WithSize(Math.Max(1, (int)width), Math.Max(1, (int)height));
            return new Picture(picture);
        }
    }

    public class Comment
    {
        internal Comment(IXLComment comment) { XL = comment; }
        internal readonly IXLComment XL;
    }

    public class CommentCollection : List<Comment>
    {
        public Comment Add(CellRange cell, string author, string text)
        {
            var comment = cell.XL.FirstCell().CreateComment();
            comment.Author = author;
            comment.AddText(text);
            var c = new Comment(comment);
            Add(c);
            return c;
        }
    }

    public enum BuiltInTableStyleId { TableStyleLight1, TableStyleMedium2, TableStyleMedium4, TableStyleDark1 }

    public class ThemeColorScheme
    {
        /// <summary>
        /// These accent colors are fixed defaults, and changing them alters no cell and no saved
        /// theme. In DevExpress the workbook's theme colors follow them.
        /// </summary>
        public Color Accent1 { get; set; } = Color.FromArgb(0x44, 0x72, 0xC4);
        public Color Accent2 { get; set; } = Color.FromArgb(0xED, 0x7D, 0x31);
        public Color Accent3 { get; set; } = Color.FromArgb(0xA5, 0xA5, 0xA5);
        public Color Accent4 { get; set; } = Color.FromArgb(0xFF, 0xC0, 0x00);
        public Color Accent5 { get; set; } = Color.FromArgb(0x5B, 0x9B, 0xD5);
        public Color Accent6 { get; set; } = Color.FromArgb(0x70, 0xAD, 0x47);
    }

    public class WorkbookTheme
    {
        readonly ThemeColorScheme colors = new ThemeColorScheme();
        public ThemeColorScheme GetColors() => colors;
    }

    public interface IWorkbook
    {
        WorksheetCollection Worksheets { get; }
        WorkbookTheme Theme { get; }
        void BeginUpdate();
        void EndUpdate();
        void ExportToPdf(System.IO.Stream stream);
    }

    public class Worksheet
    {
        internal readonly IXLWorksheet XL;
        internal Worksheet(Workbook workbook, IXLWorksheet sheet)
        {
            Workbook = workbook;
            XL = sheet;
            Cells = new SheetCells(this);
            Columns = new ColumnCollection(this);
            Rows = new RowCollection(this);
            Range = new RangeProvider(this);
            Pictures = new PictureCollection(this);
            DefinedNames = new DefinedNameCollection(this);
            ActiveView = new WorksheetView(sheet);
            PrintOptions = new WorksheetPrintOptions(sheet);
        }
        public IWorkbook Workbook { get; }
        /// <summary>
        /// Comments lists only the comments added through this object, so a loaded workbook's
        /// comments are missing from it. DevExpress lists every comment on the sheet.
        /// </summary>
        public CommentCollection Comments { get; } = new CommentCollection();
        public string Name { get => XL.Name; set => XL.Name = value; }
        public CellRange Cells { get; }
        public ColumnCollection Columns { get; }
        public RowCollection Rows { get; }
        public RangeProvider Range { get; }
        public PictureCollection Pictures { get; }
        public DefinedNameCollection DefinedNames { get; }
        public WorksheetView ActiveView { get; }
        public WorksheetPrintOptions PrintOptions { get; }
        public void MergeCells(CellRange range) => range.XL.Merge();
        public CellRange GetUsedRange() => new CellRange(this, XL.RangeUsed() ?? XL.Range(1, 1, 1, 1));
        public CellRange GetDataRange() => GetUsedRange();

        // Lengths are in the workbook's unit; ClosedXML keeps row heights in points and column widths in characters
        // (a character is 7 pixels, plus 5 of padding, at 96 pixels an inch).
        double PointsPerUnit
        {
            get
            {
                switch (((Workbook)Workbook).Unit)
                {
                    case Office.DocumentUnit.Inch: return 72;
                    case Office.DocumentUnit.Millimeter: return 72 / 25.4;
                    case Office.DocumentUnit.Centimeter: return 72 / 2.54;
                    case Office.DocumentUnit.Point: return 1;
                    default: return 72 / 300.0;
                }
            }
        }
        internal double ToPoints(double value) => value * PointsPerUnit;
        internal double FromPoints(double points) => points / PointsPerUnit;
        internal double CharsFromWidth(double value) => Math.Max(0, (ToPoints(value) * 96 / 72 - 5) / 7);
        internal double WidthFromChars(double chars) => FromPoints((chars * 7 + 5) * 72 / 96);
    }

    public class WorksheetCollection : List<Worksheet>
    {
        readonly Workbook owner;
        Worksheet active;
        public WorksheetCollection(IWorkbook owner) { this.owner = (Workbook)owner; }
        // A new sheet is named Sheet1, Sheet2, ... after the first name not yet taken.
        public Worksheet Add()
        {
            int n = 1;
            while (owner.XL.Worksheets.Contains("Sheet" + n)) n++;
            return Add("Sheet" + n);
        }
        public Worksheet Add(string name) { var w = new Worksheet(owner, owner.XL.Worksheets.Add(name)); Add(w); return w; }
        /// <summary>
        /// ActiveWorksheet starts as null, and is null again after LoadDocument, until something
        /// sets it. DevExpress makes the first sheet active.
        /// </summary>
        public Worksheet ActiveWorksheet { get => active; set { active = value; value?.XL.SetTabActive(); } }
        public Worksheet this[string name] => Find(w => w.Name == name);
    }

    public class BeforePrintSheetEventArgs : EventArgs { public int Index { get; set; } public bool Cancel { get; set; } }

    public class Workbook : IWorkbook, IDisposable
    {
        internal XLWorkbook XL = new XLWorkbook();
        public Workbook() { Worksheets = new WorksheetCollection(this); Worksheets.Add(); }
        public WorksheetCollection Worksheets { get; }
        public WorkbookTheme Theme { get; } = new WorkbookTheme();
        /// <summary>
        /// BeforePrintSheet is never raised here, since Print does nothing. DevExpress raises it
        /// before each sheet is printed.
        /// </summary>
        public event EventHandler<BeforePrintSheetEventArgs> BeforePrintSheet;
        public DevExpress.Office.DocumentUnit Unit { get; set; }
        /// <summary>
        /// BeginUpdate and EndUpdate do nothing, so every change applies at once. DevExpress holds
        /// back visual updates until EndUpdate.
        /// </summary>
        public void BeginUpdate() { } public void EndUpdate() { }
        public void Calculate() => XL.RecalculateAllFormulas();
        public void LoadDocument(string fileName, DocumentFormat format)
        {
            // Loading an .xls file throws NotSupportedException here, while DevExpress reads .xls
            // as well as .xlsx. Any other format value opens the file with ClosedXML as .xlsx.
            if (format == DocumentFormat.Xls) throw new NotSupportedException("Only .xlsx workbooks can be read in this build");
            var loaded = new XLWorkbook(fileName);
            XL.Dispose();
            XL = loaded;
            Worksheets.Clear();
            foreach (var sheet in XL.Worksheets) Worksheets.Add(new Worksheet(this, sheet));
        }
        public void SaveDocument(string fileName, DocumentFormat format)
        {
            // Saving as .xls throws, while DevExpress writes .xls as well as .xlsx. Any other
            // format value saves through ClosedXML.
            if (format == DocumentFormat.Xls) throw new NotSupportedException("Only .xlsx workbooks can be written in this build");
            XL.SaveAs(fileName);
        }
        /// <summary>
        /// Both PDF exports always throw NotSupportedException, while DevExpress writes the
        /// workbook as a PDF.
        /// </summary>
        public void ExportToPdf(string fileName, DevExpress.XtraPrinting.PdfExportOptions options) => throw new NotSupportedException("Spreadsheet export is not available in this build");
        public void ExportToPdf(System.IO.Stream stream) => throw new NotSupportedException("Spreadsheet export is not available in this build");
        /// <summary>
        /// Print does nothing here, whereas DevExpress sends the workbook to the printer.
        /// </summary>
        public void Print() { }
        public void Dispose() => XL.Dispose();
    }
}
