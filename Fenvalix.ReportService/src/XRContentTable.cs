/*
 * A report table control that rebuilds its rows at print time from the information record matching
 * the report's current subject row. OnBeforePrint finds the ObjectDataSource named
 * InformationRecordDS on the owning report, or on the parent report of a DetailReportBand. It
 * matches the current RptInfoRecSubject to a RptRootInformationRecord by InformationRecordID.
 * Depending on ContentSetType and SubjectDetailFormat, it then calls FillTableHeader for header
 * rows or FillDetailTableRow for data rows. Both fill methods read the subject's ContentSet from
 * the current row, so they only work while the report is positioned on that row.
 * CalcAvailableRowWidth supplies the printable width between the page margins that sizes the table
 * and its cells.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.UI;
using System;
using System.ComponentModel;
using System.Drawing;
using DevExpress.Utils;
using DevExpress.Utils.Serializing;
using System.Xml.Serialization;
using DevExpress.XtraReports;
using DevExpress.Drawing;
using System.Collections.Generic;
using DevExpress.Utils.Design;
using DevExpress.XtraReports.Expressions;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Registers the control in the report designer toolbox under a custom display name and SVG
    /// icon, with ContentDataSource as its default binding property.
    /// </summary>
    [ToolboxItem(true), DefaultBindingProperty("ContentDataSource"), DevExpress.Utils.Design.ToolboxSvgImage("Fenvalix.ReportService.Resources.XRContentTable.svg, Fenvalix.ReportService"), DisplayName("Fenvalix Content Table"), XRToolboxSubcategory(0, 11)]
    public class XRContentTable : XRTable
    {
        /// <summary>
        /// Registers expression-binding descriptions for four property names on XRContentPanel,
        /// each evaluated in the BeforePrint event, with ordering indices 0 to 3.
        /// </summary>
        static XRContentTable() {
            ExpressionBindingDescriptor.SetPropertyDescription(typeof(XRContentPanel), "MaxFieldWidth", new ExpressionBindingDescription(new string[] { "BeforePrint" }, 0));
            ExpressionBindingDescriptor.SetPropertyDescription(typeof(XRContentPanel), "ContentSetType", new ExpressionBindingDescription(new string[] { "BeforePrint" }, 1));
            ExpressionBindingDescriptor.SetPropertyDescription(typeof(XRContentPanel), "SubjectDetailFormat", new ExpressionBindingDescription(new string[] { "BeforePrint" }, 2));
            ExpressionBindingDescriptor.SetPropertyDescription(typeof(XRContentPanel), nameof(SubjectType), new ExpressionBindingDescription(new[] { "BeforePrint" }, 3));
        }
        /// <summary>
        /// Service instance taken from ReportService.Instance when the control is constructed.
        /// </summary>
        protected IReportService _ReportService;
        /// <summary>
        /// DefaultValue tells the layout serializer to leave out a value equal to 150, so the
        /// constructor sets the same number to keep new controls matching that default.
        /// </summary>
        [XtraSerializableProperty, DefaultValue(150F)]
        public float MaxFieldWidth { get; set; }
        /// <summary>
        /// Together with SubjectDetailFormat, selects what OnBeforePrint builds: header rows for
        /// InformationRecordDetailHeaders, data rows for InformationRecordDetails, and nothing
        /// otherwise.
        /// </summary>
        [XtraSerializableProperty, DefaultValue(EReportContentSetTypes.InformationRecordGeneral)]
        public EReportContentSetTypes ContentSetType { get; set; }
        [XtraSerializableProperty, DefaultValue(default(EReportSubjDetailFormat))]
        public EReportSubjDetailFormat SubjectDetailFormat { get; set; }
        /// <summary>
        /// Only subject rows whose SubjectTypeCode equals this value are rendered. It is also the
        /// key used to look up the record's table content set.
        /// </summary>
        [XtraSerializableProperty, DefaultValue(ESubjectType.Person)]
        public ESubjectType SubjectType { get; set; }
        protected bool _AddDefaultText = true;
        #region Ctor
        public XRContentTable()
        {
            this.MaxFieldWidth = 150;
            // LightGray makes the empty table visible on the design surface; OnBeforePrint resets
            // it to Transparent for printed output.
            this.CanShrink = true;
            this._ReportService = ReportService.Instance;
            this.BackColor = Color.LightGray;
        }
        #endregion
        #region Methods
        /// <summary>
        /// Returns the printable width between the left and right margins. For example, PageWidth
        /// 850 with margins of 100 each gives 650.
        /// </summary>
        private float CalcAvailableRowWidth()
        {
            if (this.Report is XtraReport)
            {
                var xtraReport = (XtraReport)this.Report;
                return xtraReport.PageWidth - xtraReport.Margins.Right - xtraReport.Margins.Left;
            }
            // Inside a DetailReportBand the page settings belong to the enclosing XtraReport, so
            // that report's width and margins are used instead.
            if (this.Report is DetailReportBand)
            {
                var presentationReport = (XtraReport)((DetailReportBand)this.Report).Report;
                return presentationReport.PageWidth - presentationReport.Margins.Right - presentationReport.Margins.Left;
            }
            // Any other container yields 0, which OnBeforePrint then assigns as the table width.
            return 0F;
        }

        
        protected override void OnBeforePrint(System.ComponentModel.CancelEventArgs e)
        {
            // Clears the design-time gray before the table is rendered.
            this.BackColor = Color.Transparent;
            this._ReportService.GetDataService();

            float availableWidth = this.CalcAvailableRowWidth();
            // Stretches the table to the full printable width so the column widths computed from
            // availableWidth fit it.
            this.WidthF = availableWidth;
            // First check the datasources which containt all info records of the current report. 
            // This is the direct source and the detail report datasource.
            IEnumerable<object> dataSources = null;
            // Data sources are read from the XtraReport that owns them, which for a detail band is
            // the parent report.
            if (this.Report is XtraReport)
            {
                dataSources = DevExpress.XtraReports.DataSourceManager.GetDataSources((XtraReport)this.Report, false);
            }
            else if (this.Report is DetailReportBand)
            {
                dataSources = DevExpress.XtraReports.DataSourceManager.GetDataSources((XtraReport)((DetailReportBand)this.Report).Report, false);
            }

            if (dataSources != null)
                foreach (var ds in dataSources)
                {
                    // Only the object data source named InformationRecordDS is used; data
                    // sources of other types are skipped.
                    if (ds is ObjectDataSource && ((ObjectDataSource)ds).Name == "InformationRecordDS")
                    {
                        // The current row must be a RptInfoRecSubject; a row of another type makes
                        // this cast throw InvalidCastException.
                        RptInfoRecSubject currentSubject = (RptInfoRecSubject)this.Report.GetCurrentRow();
                        // A missing subject, or a subject of another type, leaves the table empty
                        // for this row rather than showing rows from a previous subject.
                        if (currentSubject == null || currentSubject.SubjectTypeCode != SubjectType)
                        {
                            this.Rows.Clear();
                            continue;
                        }

                        // Scans every root record in the data source, but acts only on the one
                        // whose InformationRecordID matches the current subject.
                        foreach (RptRootInformationRecord r in (ObjectDataSource)ds)
                        {
                            if (currentSubject.InformationRecordID == r.InformationRecordID)
                            {
                                // table layout
                                if (ContentSetType == EReportContentSetTypes.InformationRecordDetailHeaders && SubjectDetailFormat == EReportSubjDetailFormat.TableStyle)
                                {
                                    // A record with no content set for SubjectType gets an empty
                                    // table, and the scan continues to later records.
                                    if (r.TableColumnLayouts.GetContentSet(SubjectType) != null)
                                    {
                                        if (r.TableColumnLayouts.GetContentSet(SubjectType).RowFieldsList.Count == 0)
                                        {
                                            // The column layout is loaded lazily, only while its
                                            // row field list is empty, so it is loaded once per
                                            // record. The style sheet comes from the parent
                                            // report inside a DetailReportBand, otherwise from
                                            // the report itself.
                                            r.LoadTableColumnLayout(availableWidth, (this.Report is DetailReportBand ? (XtraReport)((DetailReportBand)this.Report).Report : (XtraReport)this.Report).StyleSheet);
                                        }

                                        // The header is built once per matching record; the break
                                        // stops further records from rebuilding it.
                                        this.FillTableHeader();
                                        break;
                                    }
                                    else
                                    {
                                        this.Rows.Clear();
                                    }
                                }
                                else if (ContentSetType == EReportContentSetTypes.InformationRecordDetails && SubjectDetailFormat == EReportSubjDetailFormat.TableStyle)
                                {
                                    // Detail rows need a content set for the subject type but do
                                    // not load the column layout. They rely on the header pass, or
                                    // an earlier pass, to have filled it.
                                    if (r.TableColumnLayouts.GetContentSet(SubjectType) != null)
                                    {
                                        this.FillDetailTableRow();
                                        break;
                                    }
                                    else
                                    {
                                        this.Rows.Clear();
                                    }
                                }
                            }
                        }
                    }
                }

            // The base handler runs after the rows are rebuilt, so printing sees the new row set.
            base.OnBeforePrint(e);
        }

        /// <summary>
        /// Builds one table row for each header row of the current subject's content set, sizing
        /// every cell from its field's ColumnWidth and LabelHeight. Nothing is added unless the
        /// content set's type is InformationRecordDetails, and the rows are cleared either way.
        /// </summary>
        private void FillTableHeader()
        {
            var currentSubject = (RptInfoRecSubject)this.Report.GetCurrentRow();
            TemplatedContentSet contentSet = currentSubject.ContentSet;
            // Forces table style on the shared content set before its rows are read.
            contentSet.SubjectDetailFormat = EReportSubjDetailFormat.TableStyle;
            Rows.Clear();
            this.CalcAvailableRowWidth();
            // BeginInit and EndInit bracket the rebuild so the table defers layout updates until
            // all rows and cells are in place.
            this.BeginInit();
            if (contentSet.ContentSetType == EReportContentSetTypes.InformationRecordDetails)
            {
                foreach (TemplatedContentRow row in contentSet.ContentRows)
                {
                    if (row.IsHeader)
                    {
                        var newRow = new XRTableRow();
                        Rows.Add(newRow);
                        foreach (FormField ff in row.RowFields)
                        {
                            XRTableCell cell = new XRTableCell();
                            // The reporting label takes precedence, and the form label is the
                            // fallback when it is null or empty.
                            if (!string.IsNullOrEmpty(ff.ReportingLabel))
                            {
                                cell.Text = ff.ReportingLabel;
                            }
                            else
                            {
                                cell.Text = ff.Label;
                            }
                            

                            cell.WidthF = ff.ColumnWidth;
                            cell.HeightF = ff.LabelHeight;
                            // The row takes the height of its tallest cell. For example, cells of
                            // 18 and 30 give a row of 30.
                            if(cell.HeightF > newRow.HeightF)
                            {
                                newRow.HeightF = cell.HeightF;
                            }
                            
                            cell.StyleName = "Header";
                            newRow.Cells.Add(cell);
                        }
                        // The table height only grows, and it tracks the tallest single row rather
                        // than the sum of rows. Rows of 30 and 40 leave the table at least 40
                        // high.
                        if(newRow.HeightF > HeightF) {
                            HeightF = newRow.HeightF;
                        }
                    }
                }
            }
            this.EndInit();
        }

        /// <summary>
        /// Builds one table row per content row. Row 0 holds one cell per field with a
        /// type-specific control, row 1 holds a single full-width summary cell, and rows 2 and up
        /// hold label/value pairs. Fields are read only when the content set has exactly one field
        /// list.
        /// </summary>
        private void FillDetailTableRow()
        {
            var currentSubject = (RptInfoRecSubject)this.Report.GetCurrentRow();
            TemplatedContentSet contentSet = currentSubject.ContentSet;
            contentSet.SubjectDetailFormat = EReportSubjDetailFormat.TableStyle;
            // The full printable width is used for the row-1 summary cell and as the total for
            // each label/value pair in rows 2 and up.
            float width = this.CalcAvailableRowWidth();

            
            this.BeginInit();
            if (contentSet.ContentSetType == EReportContentSetTypes.InformationRecordDetails)
            {
                Rows.Clear();
                // Rows are created up front, one per content row, so that field.Row can index Rows
                // directly. Any field.Row at or beyond ContentRows.Count would therefore fail.
                for (int i = 0; i < contentSet.ContentRows.Count; i++)
                {
                    var newRow = new XRTableRow();
                    newRow.HeightF = 20;
                    Rows.Add(newRow);
                    // the first data table will contain the main report information, we must use the normal style for that table
                    if (i == 0)
                    {
                        // The first row is styled Normal, and every later row is styled Overflow.
                        newRow.StyleName = "Normal";
                    }
                    // next data table up to the design time layout can be used for overflow, 
                    // we must use the overflow style for cell witdh
                    else if (i > 0)
                    {
                        newRow.StyleName = "Overflow";
                    }
                }
                if (contentSet.RowFieldsList.Count == 1)
                {

                    foreach (FormField field in contentSet.RowFieldsList[0])
                    {
                        // a negative row or column value indicates a field which not visible on the form.
                        if (field.Row == -1 || field.Column == -1) continue;

                        {
                            if (field.Row == 0)
                            {
                                if (field.Column < 0) continue;

                                // A row-0 field's Column also indexes the first content row's
                                // fields, and that field's ColumnWidth becomes the cell width.
                                float fieldWidth = contentSet.ContentRows[0].RowFields[field.Column].ColumnWidth;
                                switch (field.InfoValueType)
                                {
                                    case EInfoValueType.Integer:
                                        // Fields with one of the three rating info-type codes get
                                        // a rating panel; other integers become centered text
                                        // cells.
                                        if (field.InfoTypeCode == Constants.DOC_USER_RATING_INFOTYPECODE ||
                                            field.InfoTypeCode == Constants.RESEARCH_PRIORITY_INFOTYPECODE ||
                                            field.InfoTypeCode == Constants.RESEARCH_USERRATING_INFOTYPECODE)
                                        {
                                            // create the cell container, if this is to be a rating panel then set the control to a rating panel
                                            int rating = 0;
                                            // Rating stays 0 when the text is empty or not a valid
                                            // integer, so the panel then shows no rating.
                                            if (!string.IsNullOrEmpty(field.Text) && int.TryParse(field.Text, out rating))
                                            {
                                                rating = Convert.ToInt32(field.Text);
                                            }

                                            var cell = new XRTableCell();
                                            cell.CanGrow = true;
                                            cell.CanShrink = true;
                                            cell.Text = field.Text;
                                            cell.WidthF = fieldWidth;
                                            cell.StyleName = "Normal";
                                            cell.Controls.Add(new XRRatingPanel
                                            {
                                                RatingValue = rating,
                                                CanGrow = true,
                                                CanShrink = true,
                                                Text = string.Empty,
                                                WidthF = fieldWidth,
                                                StyleName = "Normal"
                                            });
                                            Rows[field.Row].Cells.Add(cell);
                                            break;
                                        }
                                        {
                                            var cell = new XRTableCell();
                                            cell.CanGrow = true;
                                            cell.CanShrink = true;
                                            cell.Text = field.Text;
                                            cell.TextAlignment = TextAlignment.MiddleCenter;
                                            cell.WidthF = fieldWidth;
                                            cell.StyleName = "Normal";
                                            Rows[field.Row].Cells.Add(cell);
                                            break;
                                        }

                                    case EInfoValueType.Boolean:
                                        {
                                            var cell = new XRTableCell();
                                            cell.CanGrow = true;
                                            cell.CanShrink = true;
                                            cell.Text = field.Text;
                                            cell.WidthF = fieldWidth;
                                            cell.StyleName = "Normal";
                                            // Checkbox fields get two units of left and right
                                            // padding at 96 DPI. The box is ticked only when the
                                            // text equals "true", ignoring case.
                                            cell.Padding = new PaddingInfo(2, 2, 0, 0, 96f);
                                            cell.Controls.Add(new XRCheckBox()
                                            {
                                                Checked = (string.Compare(field.Text, "true", true) == 0),
                                                GlyphAlignment = HorzAlignment.Center,
                                                Padding = new PaddingInfo(2, 2, 0, 0, 96f),
                                                CanGrow = true,
                                                CanShrink = true,
                                                Text = string.Empty,
                                                WidthF = fieldWidth,
                                                StyleName = "Normal"
                                            });
                                            Rows[field.Row].Cells.Add(cell);
                                            break;
                                        }
                                    // Every other value type becomes a plain left-aligned text
                                    // cell.
                                    default:
                                        {
                                            var cell = new XRTableCell();
                                            cell.CanGrow = true;
                                            cell.CanShrink = true;
                                            cell.Text = field.Text;
                                            cell.WidthF = fieldWidth;
                                            cell.StyleName = "Normal";
                                            cell.TextAlignment = TextAlignment.MiddleLeft;
                                            Rows[field.Row].Cells.Add(cell);
                                            break;
                                        }
                                }
                            }
                            else if (field.Row == 1)
                            {
                                // All row-1 fields are merged into one markup cell spanning the
                                // full width, and later fields are appended to it with a semicolon
                                // separator.
                                XRTableCell cell = null;

                                // A cell is added only for a true Boolean or a non-empty value.
                                // Otherwise it is discarded, and the next field tries again
                                // because the row still has no cell.
                                if (Rows[1].Cells.Count == 0)
                                {
                                    cell = new XRTableCell();
                                    cell.WidthF = width;
                                    cell.CanGrow = true;
                                    cell.CanShrink = true;
                                    cell.AllowMarkupText = true;
                                    cell.StyleName = "Overflow";
                                    cell.TextAlignment = TextAlignment.MiddleLeft;
                                    if (field.InfoValueType == EInfoValueType.Boolean)
                                    {
                                        if (string.Compare(field.Text, "true", true) == 0)
                                        {
                                            cell.Text = string.Format("{0}", field.ReportingLabel);
                                            Rows[field.Row].Cells.Add(cell);
                                        }
                                    }
                                    else if (!string.IsNullOrEmpty(field.Text))
                                    {
                                        // The first entry puts the colon inside the italic label.
                                        // With A="x" followed by a true Boolean B, the cell reads
                                        // "<i>A:</i> x;   B".
                                        cell.Text = string.Format("<i>{0}:</i> {1}", field.ReportingLabel, field.Text);
                                        Rows[field.Row].Cells.Add(cell);
                                    }
                                }
                                else
                                {
                                    cell = Rows[field.Row].Cells[0];
                                    if (field.InfoValueType == EInfoValueType.Boolean)
                                    {
                                        if (string.Compare(field.Text, "true", true) == 0)
                                        {
                                            cell.Text += string.Format(";   {0}", field.ReportingLabel);
                                        }
                                    }
                                    else if (!string.IsNullOrEmpty(field.Text))
                                    {
                                        // Appended entries put the colon after the closing italic
                                        // tag, unlike the first entry.
                                        cell.Text += string.Format(";   <i>{0}</i>: {1}", field.ReportingLabel, field.Text);
                                    }
                                }

                            }
                            else if (field.Row >= 2)
                            {

                                // Each field in rows 2 and up adds two cells to its row: a label
                                // cell sized from the design-time column width, and a value cell
                                // taking the rest of the width.
                                var labelCell = new XRTableCell();

                                {
                                    // Left Column
                                    float fieldWidth = contentSet.ContentRows[field.Row].RowFields[field.Column].ColumnWidth;
                                    labelCell.WidthF = fieldWidth;
                                    labelCell.CanGrow = true;
                                    labelCell.CanShrink = true;
                                    labelCell.StyleName = "Label";
                                    labelCell.Multiline = true;
                                    labelCell.Text = field.Label;
                                    // Appends a colon unless the label is empty or already ends
                                    // with one.
                                    if (!string.IsNullOrEmpty(labelCell.Text) && !labelCell.Text.EndsWith(":")) labelCell.Text = labelCell.Text + ":";
                                    labelCell.WordWrap = true;

                                    Rows[field.Row].Cells.Add(labelCell);

                                    var textCell = new XRTableCell();
                                    // The value cell fills what the label leaves. With width 650
                                    // and a label width of 150, it is 500 wide.
                                    textCell.WidthF = width - fieldWidth;
                                    textCell.CanGrow = true;
                                    textCell.CanShrink = true;
                                    textCell.StyleName = "Normal";
                                    // Markup is enabled, so tags in the field text are rendered
                                    // rather than printed literally.
                                    textCell.AllowMarkupText = true;
                                    textCell.Multiline = true;
                                    textCell.Text = field.Text;
                                    textCell.WordWrap = true;
                                    Rows[field.Row].Cells.Add(textCell);
                                }
                            }
                        }
                    }
                }
            }
            // Ends the batched update begun before the rows were built, even when the content set
            // type skipped the rebuild.
            this.EndInit();
        }
        #endregion

    }
}
