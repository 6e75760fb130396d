// Stands in for DevExpress reporting, printing, rich-text and data libraries (not served here): plain types with the members the code calls, no rendering. The spreadsheet is in Spreadsheet.cs.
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
