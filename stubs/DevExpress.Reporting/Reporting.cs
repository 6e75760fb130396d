// Stands in for DevExpress reporting, printing, rich-text and data libraries (not served here): plain types with the members the code calls, no rendering.
using System;
using System.Collections.Generic;
using System.Drawing;

namespace DevExpress.XtraReports.Wizards
{
    public class XtraReportModel : ICloneable
    {
        public XtraReportModel() { }
        public XtraReportModel(XtraReportModel model) { }
        public virtual object Clone() => new XtraReportModel(this);
    }
}

namespace DevExpress.XtraGrid
{
    public enum ColumnSortMode { Default, Value, DisplayText, Custom }
}

namespace DevExpress.XtraRichEdit
{
    public class RichEditUnhandledExceptionEventArgs : EventArgs
    {
        public Exception Exception { get; set; }
        public bool Handled { get; set; }
    }

    public class RichEditInvalidFormatExceptionEventArgs : EventArgs
    {
        public Exception Exception { get; set; }
    }
}

namespace DevExpress.XtraRichEdit
{
    public class RichEditDocumentServer : IDisposable
    {
        public event EventHandler<RichEditInvalidFormatExceptionEventArgs> InvalidFormatException;
        public event EventHandler<RichEditUnhandledExceptionEventArgs> UnhandledException;
        public API.Native.Document Document { get; } = new API.Native.Document();
        public void LoadDocument(string fileName) => Document.Text = System.IO.File.ReadAllText(fileName);
        public void Dispose() { }
    }
}

namespace DevExpress.XtraRichEdit.API.Native
{
    public class DocumentRange
    {
        internal int Start, End;
    }

    public class Document
    {
        internal string Text = "";
        public int Length => Text.Length;
        public DocumentRange CreateRange(int start, int length) => new DocumentRange { Start = start, End = Math.Min(Text.Length, start + length) };
        public void Delete(DocumentRange range) => Text = Text.Remove(range.Start, range.End - range.Start);
    }
}

namespace DevExpress.Pdf
{
    public class PdfRectangle
    {
        public double Width { get; set; }
        public double Height { get; set; }
    }

    public class PdfPage
    {
        public PdfRectangle CropBox { get; } = new PdfRectangle();
        public int Rotate { get; set; }
    }

    public class PdfDocument
    {
        public System.Collections.Generic.IList<PdfPage> Pages { get; } = new System.Collections.Generic.List<PdfPage>();
    }

    public static class PdfPaperSize
    {
        public static RectangleF Letter => new RectangleF(0, 0, 612, 792);
        public static RectangleF LetterRotated => new RectangleF(0, 0, 792, 612);
    }

    public class PdfStringFormat
    {
        public static PdfStringFormat GenericTypographic { get; } = new PdfStringFormat();
    }

    public class PdfGraphics : IDisposable
    {
        static SizeF Measure(string text, System.Drawing.Font font, float width)
        {
            float w = (text ?? "").Length * font.SizeInPoints * 0.5f, h = font.SizeInPoints * 1.2f;
            if (width > 0 && w > width) { h *= (float)Math.Ceiling(w / width); w = width; }
            return new SizeF(w, h);
        }
        public SizeF MeasureString(string text, System.Drawing.Font font, PdfStringFormat format, double dpiX, double dpiY) => Measure(text, font, 0);
        public SizeF MeasureString(string text, System.Drawing.Font font, SizeF layoutArea, PdfStringFormat format, double dpiX, double dpiY, out int charactersFitted, out int linesFilled)
        {
            var r = Measure(text, font, layoutArea.Width);
            charactersFitted = (text ?? "").Length;
            linesFilled = (int)Math.Ceiling(r.Height / (font.SizeInPoints * 1.2f));
            return r;
        }
        public void DrawString(string text, System.Drawing.Font font, System.Drawing.Brush brush, RectangleF layout) { }
        public void DrawString(string text, System.Drawing.Font font, System.Drawing.Brush brush, float x, float y) { }
        public void DrawLine(System.Drawing.Pen pen, float x1, float y1, float x2, float y2) { }
        public void DrawImage(System.Drawing.Image image, RectangleF bounds) { }
        public void Dispose() { }
    }

    public class PdfDocumentProcessor : IDisposable
    {
        public void CreateEmptyDocument(string path) => Document = new PdfDocument();
        public PdfGraphics CreateGraphics() => new PdfGraphics();
        public void RenderNewPage(RectangleF pageSize, PdfGraphics graphics) => Document.Pages.Add(new PdfPage());
        public PdfDocument Document { get; private set; }
        public void LoadDocument(string path) { if (!System.IO.File.Exists(path)) throw new System.IO.FileNotFoundException(path); Document = new PdfDocument(); }
        public System.Drawing.Bitmap CreateBitmap(int pageNumber, int largestEdgeLength) => throw new NotSupportedException("PDF rendering is not available in this build");
        public void CloseDocument() => Document = null;
        public void Dispose() { }
    }
}

namespace DevExpress.XtraPrinting
{
    public enum ImageExportMode { SingleFile, SingleFilePageByPage, DifferentFiles }

    public class ImageExportOptions
    {
        public string PageRange { get; set; }
        public ImageExportMode ExportMode { get; set; }
        public System.Drawing.Imaging.ImageFormat Format { get; set; }
        public int Resolution { get; set; }
    }

    public class PrintingSystem : PrintingSystemBase { }
}

namespace DevExpress.XtraPrintingLinks
{
    public class PrintableComponentLink : IDisposable
    {
        public PrintableComponentLink(XtraPrinting.PrintingSystem printingSystem) { }
        public object Component { get; set; }
        public void CreateDocument(bool buildPagesInBackground) { }
        public void ExportToImage(System.IO.Stream stream, XtraPrinting.ImageExportOptions options) => throw new NotSupportedException("Printing is not available in this build");
        public void Dispose() { }
    }

    public class LegacyPrintableComponentLink : IDisposable
    {
        public LegacyPrintableComponentLink(object component) { }
        public void CreateDocument() { }
        public void ExportToImage(System.IO.Stream stream, System.Drawing.Imaging.ImageFormat format) => throw new NotSupportedException("Printing is not available in this build");
        public void Dispose() { }
    }
}

namespace DevExpress.Drawing.Printing
{
    public enum DXPaperKind { Custom = 0, Letter = 1, Legal = 5, A4 = 9 }
}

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
        public PageOrientation Orientation { get; set; }
        public bool ShowHeadings { get; set; }
        public Drawing.Printing.DXPaperKind PaperKind { get; set; }
        public Margins Margins { get; } = new Margins();
    }
    public class WorksheetPrintOptions
    {
        public bool BlackAndWhite { get; set; }
        public bool PrintGridlines { get; set; }
        public bool FitToPage { get; set; }
        public int FitToWidth { get; set; }
        public int FitToHeight { get; set; }
        public ErrorsPrintMode ErrorsPrintMode { get; set; }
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
    }
    public class SpreadsheetFont { public double Size { get; set; } public string Name { get; set; } public bool Bold { get; set; } public bool Italic { get; set; } public Color Color { get; set; } public SpreadsheetFontStyle FontStyle { get; set; } }
    public class Alignment { public SpreadsheetHorizontalAlignment Horizontal { get; set; } public SpreadsheetVerticalAlignment Vertical { get; set; } public bool WrapText { get; set; } public int RotationAngle { get; set; } }
    public class Border { public BorderLineStyle LineStyle { get; set; } public Color Color { get; set; } }
    public class Borders { public Border TopBorder { get; } = new Border(); public Border BottomBorder { get; } = new Border(); public Border LeftBorder { get; } = new Border(); public Border RightBorder { get; } = new Border(); public void SetAllBorders(Color color, BorderLineStyle style) { } public void SetOutsideBorders(Color color, BorderLineStyle style) { } }
    public class Formatting { public Alignment Alignment { get; } = new Alignment(); public SpreadsheetFont Font { get; } = new SpreadsheetFont(); public Borders Borders { get; } = new Borders(); }
    public class CellRange
    {
        public CellValue Value { get; set; }
        public Color FillColor { get; set; }
        public Fill Fill { get; } = new Fill();
        public int ColumnIndex { get; set; }
        public void SetValue(object value) => Value = CellValue.FromObject(value);
        public string Name { get; set; }
        public double ColumnWidth { get; set; }
        public double RowHeight { get; set; }
        public int ColumnCount { get; set; }
        public int RowCount { get; set; }
        public SpreadsheetFont Font { get; } = new SpreadsheetFont();
        public Alignment Alignment { get; } = new Alignment();
        public Borders Borders { get; } = new Borders();
        public Cell this[int row, int column] => new Cell();
        public Cell this[string reference] => new Cell();
        public Formatting BeginUpdateFormatting() => new Formatting();
        public void EndUpdateFormatting(Formatting formatting) { }
        public string GetReferenceA1() => "";
        public void SetInsideBorders(Color color, BorderLineStyle style) { }
    }
    public class Cell : CellRange { }
    public class Column : CellRange { public double Width { get; set; } public bool Visible { get; set; } }
    public class Row : CellRange { public double Height { get; set; } public void AutoFit() { } }
    public class ColumnCollection { public Column this[int index] => new Column(); public Column this[string name] => new Column(); public void AutoFit(int first, int last) { } }
    public class RowCollection { public Row this[int index] => new Row(); }
    public class RangeProvider { public CellRange FromLTRB(int left, int top, int right, int bottom) => new CellRange(); public CellRange this[string reference] => new CellRange(); }
    public class DefinedNameCollection { public void Add(string name, string refersTo) { } }
    public class SpreadsheetImageSource { public static SpreadsheetImageSource FromStream(System.IO.Stream stream) => new SpreadsheetImageSource(); }
    public class Picture { }
    public class PictureCollection { public Picture AddPicture(SpreadsheetImageSource image, CellRange targetCell, bool lockAspectRatio) => new Picture(); }
    public class Fill
    {
        public Color BackgroundColor { get; set; }
    }

    public class Comment { }

    public class CommentCollection : List<Comment>
    {
        public Comment Add(CellRange cell, string author, string text) { var c = new Comment(); Add(c); return c; }
    }

    public enum BuiltInTableStyleId { TableStyleLight1, TableStyleMedium2, TableStyleMedium4, TableStyleDark1 }

    public class ThemeColorScheme
    {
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
        public Worksheet(IWorkbook workbook = null) { Workbook = workbook; }
        public IWorkbook Workbook { get; }
        public CommentCollection Comments { get; } = new CommentCollection();
        public string Name { get; set; }
        public CellRange Cells { get; } = new CellRange();
        public ColumnCollection Columns { get; } = new ColumnCollection();
        public RowCollection Rows { get; } = new RowCollection();
        public RangeProvider Range { get; } = new RangeProvider();
        public PictureCollection Pictures { get; } = new PictureCollection();
        public DefinedNameCollection DefinedNames { get; } = new DefinedNameCollection();
        public WorksheetView ActiveView { get; } = new WorksheetView();
        public WorksheetPrintOptions PrintOptions { get; } = new WorksheetPrintOptions();
        public void MergeCells(CellRange range) { }
        public CellRange GetUsedRange() => new CellRange();
        public CellRange GetDataRange() => new CellRange();
    }
    public class WorksheetCollection : List<Worksheet>
    {
        readonly IWorkbook owner;
        public WorksheetCollection(IWorkbook owner) { this.owner = owner; }
        public Worksheet Add() { var w = new Worksheet(owner); Add(w); return w; }
        public Worksheet Add(string name) { var w = Add(); w.Name = name; return w; }
        public Worksheet ActiveWorksheet { get; set; }
        public Worksheet this[string name] => Find(w => w.Name == name);
    }
    public class BeforePrintSheetEventArgs : EventArgs { public int Index { get; set; } public bool Cancel { get; set; } }
    public class Workbook : IWorkbook, IDisposable
    {
        public Workbook() { Worksheets = new WorksheetCollection(this); Worksheets.Add(); }
        public WorksheetCollection Worksheets { get; }
        public WorkbookTheme Theme { get; } = new WorkbookTheme();
        public event EventHandler<BeforePrintSheetEventArgs> BeforePrintSheet;
        public DevExpress.Office.DocumentUnit Unit { get; set; }
        public void BeginUpdate() { } public void EndUpdate() { } public void Calculate() { }
        public void LoadDocument(string fileName, DocumentFormat format) { if (!System.IO.File.Exists(fileName)) throw new System.IO.FileNotFoundException(fileName); }
        public void SaveDocument(string fileName, DocumentFormat format) { }
        public void ExportToPdf(string fileName, DevExpress.XtraPrinting.PdfExportOptions options) => throw new NotSupportedException("Spreadsheet export is not available in this build");
        public void ExportToPdf(System.IO.Stream stream) => throw new NotSupportedException("Spreadsheet export is not available in this build");
        public void Print() { }
        public void Dispose() { }
    }
}

namespace DevExpress.Utils
{
    public enum DefaultBoolean { True, False, Default }
}

namespace DevExpress.Export
{
    public enum ExportType { Default, DataAware, WYSIWYG }
    public enum LayoutMode { Standard, Table }
    public enum UnboundExpressionExportMode { AsValue, AsFormula }

    public class BeforeExportTableEventArgs : EventArgs
    {
        public Xl.XlTable Table { get; } = new Xl.XlTable();
    }
}

namespace DevExpress.XtraPrinting
{
    public enum XlsxExportMode { SingleFile, SingleFilePageByPage, DifferentFiles }

    public class XlExportOptionsBase
    {
        public bool RawDataMode { get; set; }
        public Export.ExportType ExportType { get; set; }
    }

    public class XlsxExportOptions : XlExportOptionsBase
    {
        public XlsxExportMode ExportMode { get; set; }
    }

    public class XlsxExportOptionsEx : XlsxExportOptions
    {
        public Export.UnboundExpressionExportMode UnboundExpressionExportMode { get; set; }
        public Export.LayoutMode LayoutMode { get; set; }
        public event Action<Export.BeforeExportTableEventArgs> BeforeExportTable;
    }
}

namespace DevExpress.Data.Filtering
{
    public enum FunctionCategory { DateTime, Logical, Math, String, All, Custom }

    public interface ICustomFunctionOperator
    {
        string Name { get; }
        object Evaluate(params object[] operands);
        Type ResultType(params Type[] operands);
    }

    public interface ICustomFunctionOperatorBrowsable : ICustomFunctionOperator
    {
        int MinOperandCount { get; }
        int MaxOperandCount { get; }
        string Description { get; }
        FunctionCategory Category { get; }
        bool IsValidOperandCount(int count);
        bool IsValidOperandType(int operandIndex, int operandCount, Type type);
    }

    public interface ICustomFunctionCategory
    {
        string FunctionCategory { get; }
    }

    public interface ICustomAggregateFunction
    {
        Type GetAggregationContextType(Type inputType);
    }

    public interface ICustomAggregateFunctionContext<TInput, TResult>
    {
        void Process(TInput value);
        TResult GetResult();
    }

    public abstract class CriteriaOperator
    {
        static readonly System.Collections.Generic.Dictionary<string, ICustomFunctionOperator> functions = new System.Collections.Generic.Dictionary<string, ICustomFunctionOperator>();
        public static void RegisterCustomFunction(ICustomFunctionOperator function) => functions[function.Name] = function;
    }
}

namespace DevExpress.Export.Xl
{
    public class XlTableStyleInfo
    {
        public string Name { get; set; }
    }

    public class XlTable
    {
        public XlTableStyleInfo Style { get; } = new XlTableStyleInfo();
    }
}

namespace DevExpress.Data
{
    public enum ColumnSortOrder { None, Ascending, Descending }
}

namespace DevExpress.XtraSpreadsheet.Commands
{
    public enum SpreadsheetCommandId { None, CutSelection, CopySelection, PasteSelection, InsertHyperlinkContextMenuItem }
}

namespace DevExpress.XtraSpreadsheet
{
    public enum DocumentCapability { Default, Disabled, Enabled, Hidden }
}

namespace DevExpress.Data.TreeList
{
    public class TreeListNodeBase
    {
        public object Content { get; set; }
        public int RowHandle { get; set; }
    }
}
