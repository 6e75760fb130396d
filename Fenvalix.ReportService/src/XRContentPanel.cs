/*
 * Builds a report container whose child controls are created at print time from the current data
 * row. Before each print it sets its width to the page width between margins, clears or keeps its
 * children, and walks the report's object data sources. Based on each source's name and the chosen
 * ContentSetType, it adds a right-aligned thumbnail and a top-down stack of ContentRowPanel rows
 * taken from the row's content set. Each row is placed VerticalSpacing below the previous row's
 * height. ContentPanelPresenter draws the panel at run time and DesignContentPanelPresenter draws
 * it in the designer, while the inherited text and font properties are fixed so the panel works
 * only as a container.
 */
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.Utils.Serializing;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Drawing;
using DevExpress.XtraReports;
using DevExpress.XtraReports.Expressions;
using DevExpress.XtraReports.UI;
using System;
using System.ComponentModel;
using Fenvalix.Common;
using ContentSetType = Fenvalix.Common.EReportContentSetTypes;
using SubjDetailFormat = Fenvalix.Common.EReportSubjDetailFormat;
using System.Drawing;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Puts the control in the report designer toolbox with its display name and SVG icon, and
    /// names ContentDataSource as the default binding property.
    /// </summary>
    [ToolboxItem(true), DefaultBindingProperty("ContentDataSource"),
    DisplayName("Fenvalix Content Panel"),
    DevExpress.Utils.Design.ToolboxSvgImage("Fenvalix.ReportService.Resources.content_set.svg, Fenvalix.ReportService"),
    XRToolboxSubcategory(0, 10)]
    public class XRContentPanel : XRControl
    {
        #region Constructor & Initializer
        /// <summary>
        /// Registers the five layout properties for expression bindings that are evaluated in the
        /// BeforePrint event, with positions 0 to 4 in that order.
        /// </summary>
        static XRContentPanel()
        {
            string[] events = new string[] { "BeforePrint" };
            ExpressionBindingDescriptor.SetPropertyDescription(typeof(XRContentPanel), "MaxFieldWidth", new ExpressionBindingDescription(events, 0, null, ""));
            ExpressionBindingDescriptor.SetPropertyDescription(typeof(XRContentPanel), "HorizontalSpacing", new ExpressionBindingDescription(events, 1, null, ""));
            ExpressionBindingDescriptor.SetPropertyDescription(typeof(XRContentPanel), "VerticalSpacing", new ExpressionBindingDescription(events, 2, null, ""));
            ExpressionBindingDescriptor.SetPropertyDescription(typeof(XRContentPanel), "ContentSetType", new ExpressionBindingDescription(events, 3, null, ""));
            ExpressionBindingDescriptor.SetPropertyDescription(typeof(XRContentPanel), "SubjectDetailFormat", new ExpressionBindingDescription(events, 4, null, ""));
        }

        /// <summary>
        /// CanShrink starts as true, so the panel can collapse when print time adds no children.
        /// The service is taken once from the shared ReportService instance and used later for
        /// every ContentRowPanel.
        /// </summary>
        public XRContentPanel()
        {
            CanShrink = true;
            _ReportService = ReportService.Instance;
        }
        #endregion
        #region Properties
        /// <summary>
        /// Picks the branch that draws content. HeaderBand, InformationRecordGeneral and
        /// InformationRecordDetails are handled under InformationRecordDS, and Source,
        /// ResearchProject, ResearchObjective and ResearchTask each match one other data source
        /// name. Any other pairing adds nothing.
        /// </summary>
        [DefaultValue(0), XtraSerializableProperty]
        public ContentSetType ContentSetType { get; set; }
        /// <summary>
        /// Read only together with InformationRecordDetails. FormStyle draws the templated subject
        /// content, and any other format keeps the children placed in the designer, because they
        /// are not cleared.
        /// </summary>
        [DefaultValue(0), XtraSerializableProperty]
        public SubjDetailFormat SubjectDetailFormat { get; set; }

        [DefaultValue(150f), XtraSerializableProperty]
        public float MaxFieldWidth { get; set; } = 150;
        [DefaultValue(10f), XtraSerializableProperty]
        public float HorizontalSpacing { get; set; } = 10;
        /// <summary>
        /// Gap added below each row before the next one starts. With row heights 20 and 30 and a
        /// gap of 6, the rows sit at tops 0 and 26, and the running top ends at 62.
        /// </summary>
        [DefaultValue(8f), XtraSerializableProperty]
        public float VerticalSpacing { get; set; } = 6;
        #endregion

        [Description("Overrides the XRControl.CanHaveChildren property.")]
        public override bool CanHaveChildren => true;

        /// <summary>
        /// Re-exposed so the content orientation shows in the property grid and in code completion.
        /// </summary>
        [Description("Specifies the content orientation of controls residing within the XRPanel."), DXHelpExclude(false), Browsable(true), EditorBrowsable(EditorBrowsableState.Always)]
        public override RightToLeft RightToLeft { get; set; }

        [Description("Specifies the inner indents to be maintained when report elements are aligned to the XRPanel‘s edges using snap lines."), DXHelpExclude(false), Browsable(true), EditorBrowsable(EditorBrowsableState.Always)]
        public override PaddingInfo SnapLinePadding
        {
            get
            {
                return base.SnapLinePadding;
            }
            set
            {
                base.SnapLinePadding = value;
            }
        }

        /// <summary>
        /// The getter passes the base value through and the setter discards every assignment, so
        /// the font cannot be changed. The property is hidden from the property grid, from designer
        /// serialization and from XtraSerialization. ForeColor, Text, TextAlignment and WordWrap
        /// below follow the same pattern.
        /// </summary>
        [DXHelpExclude(true), Browsable(false), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), XtraSerializableProperty(XtraSerializationVisibility.Hidden)]
        public override DevExpress.Drawing.DXFont Font
        {
            get
            {
                return base.Font;
            }
            set
            {
            }
        }

        [DXHelpExclude(true), Browsable(false), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), XtraSerializableProperty(XtraSerializationVisibility.Hidden)]
        public override Color ForeColor
        {
            get
            {
                return base.ForeColor;
            }
            set
            {
            }
        }

        [DXHelpExclude(true), Browsable(false), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), XtraSerializableProperty(XtraSerializationVisibility.Hidden), Bindable(false)]
        public override string Text
        {
            get
            {
                return base.Text;
            }
            set
            {
            }
        }

        /// <summary>
        /// Always reads as an empty string, and assignments are dropped.
        /// </summary>
        [DXHelpExclude(true), Browsable(false), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), XtraSerializableProperty(XtraSerializationVisibility.Hidden)]
        public override string XlsxFormatString
        {
            get
            {
                return "";
            }
            set
            {
            }
        }

        [DXHelpExclude(true), Browsable(false), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), XtraSerializableProperty(XtraSerializationVisibility.Hidden)]
        public override TextAlignment TextAlignment
        {
            get
            {
                return base.TextAlignment;
            }
            set
            {
            }
        }

        [DXHelpExclude(true), Browsable(false), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), XtraSerializableProperty(XtraSerializationVisibility.Hidden)]
        public override bool WordWrap
        {
            get
            {
                return base.WordWrap;
            }
            set
            {
            }
        }

        /// <summary>
        /// Sealed so subclasses cannot bring the description back. It always reads empty.
        /// </summary>
        [DXHelpExclude(true), Browsable(false), Bindable(false), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), XtraSerializableProperty(XtraSerializationVisibility.Hidden)]
        public sealed override string AccessibleDescription
        {
            get
            {
                return string.Empty;
            }
            set
            {
            }
        }

        /// <summary>
        /// Re-exposed as visible and serializable so the designer keeps the grow setting.
        /// NeedCalcContainerHeight also reads it.
        /// </summary>
        [Description("Gets or sets a value indicating whether the panel’s height can grow in order to display the contents in their entirety."), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), Browsable(true), XtraSerializableProperty()]
        public override bool CanGrow
        {
            get
            {
                return base.CanGrow;
            }
            set
            {
                base.CanGrow = value;
            }
        }

        /// <summary>
        /// Re-exposed like CanGrow. The constructor turns it on by default.
        /// </summary>
        [Description("Specifies whether or not the panel’s height is allowed to decrease if its contents do not completely fit into the control’s dimensions."), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), Browsable(true), XtraSerializableProperty()]
        public override bool CanShrink
        {
            get
            {
                return base.CanShrink;
            }
            set
            {
                base.CanShrink = value;
            }
        }

        /// <summary>
        /// The container height is recomputed from the children whenever the panel may either grow
        /// or shrink. If both flags are off, the designed height is kept.
        /// </summary>
        protected override bool NeedCalcContainerHeight
        {
            get
            {
                return CanGrow || CanShrink;
            }
        }

        /// <summary>
        /// The default width and height match the stock panel's default size.
        /// </summary>
        protected override int DefaultWidth
        {
            get
            {
                return DevExpress.XtraReports.Native.DefaultSizes.Panel.Width;
            }
        }

        protected override int DefaultHeight
        {
            get
            {
                return DevExpress.XtraReports.Native.DefaultSizes.Panel.Height;
            }
        }

        /// <summary>
        /// Both accessors ignore the handler, so subscribing to TextChanged has no effect.
        /// </summary>
        [Browsable(false), EditorBrowsable(EditorBrowsableState.Never)]
        public override event EventHandler TextChanged
        {
            add { }
            remove { }
        }

        #region Definitions
        protected override XRControlScripts CreateScripts()
        {
            return new XRPanelScripts(this);
        }

        /// <summary>
        /// The first factory supplies the run-time presenter and the second supplies the designer
        /// presenter.
        /// </summary>
        protected override DevExpress.XtraReports.Native.Presenters.ControlPresenter CreatePresenter()
        {
            return CreatePresenter<DevExpress.XtraReports.Native.Presenters.ControlPresenter>(
                () => { return new ContentPanelPresenter(this); },
                () => { return new DesignContentPanelPresenter(this); });
        }
        /// <summary>
        /// Return the VisualBrick that represents this content panel on preview or print
        /// </summary>
        protected override VisualBrick CreateBrick(VisualBrick[] childrenBricks)
        {
            // A new presenter is created on each call, and it turns the already built child bricks
            // into this panel's brick.
            return CreatePresenter().CreateBrick(childrenBricks);
        }

        /// <summary>
        /// Set in the constructor and passed to every ContentRowPanel built during printing.
        /// </summary>
        protected IReportService _ReportService;
        #endregion

        #region Custom
        /// <summary>
        /// Returns the page width minus the left and right margins. For example, 850 − 100 − 100
        /// gives 650. For a detail band it uses the page settings of the band's owning report, and
        /// it returns 0 when Report is neither type.
        /// </summary>
        private float CalcAvailableRowWidth()
        {
            if (Report is XtraReport rptCur)
            {
                return (rptCur.PageWidth - rptCur.Margins.Right - rptCur.Margins.Left);
            }
            if (Report is DetailReportBand detCur)
            {
                XtraReport rptDet = (XtraReport)detCur.Report;
                return (rptDet.PageWidth - rptDet.Margins.Right - rptDet.Margins.Left);
            }
            return 0f;
        }

        /// <summary>
        /// The children are built before the base call, so BeforePrint handlers already see the
        /// generated rows.
        /// </summary>
        protected override void OnBeforePrint(System.ComponentModel.CancelEventArgs e)
        {
            _ReportService.GetDataService();
            float fAvailableRowWidth = CalcAvailableRowWidth();

            // The width is set first because AddMediaItemToBand and DrawInfoRecHeaderContent both
            // use WidthF to place and size their controls.
            WidthF = fAvailableRowWidth;
            // Children from earlier rows are removed unless the panel is InformationRecordDetails
            // in a non-FormStyle format. In that one case the designer-placed children are kept
            // and printed as they are.
            if ((ContentSetType == ContentSetType.InformationRecordDetails && SubjectDetailFormat != SubjDetailFormat.FormStyle) == false)
                Controls.Clear();

            // Data sources are looked up on the top-level report, or on the report that owns the
            // detail band. Any other container gives null, and then nothing is added.
            var dataSources = Report is XtraReport ? DataSourceManager.GetDataSources(Report as XtraReport) :
                (Report is DetailReportBand) ? DataSourceManager.GetDataSources((XtraReport)(Report as DetailReportBand).Report) : null;
            if (dataSources != null)
            {
                foreach (var item in dataSources)
                {
                    if (!(item is ObjectDataSource))
                        continue;
                    // Only object data sources are read. Its name decides which record type the
                    // current row is cast to.
                    switch ((item as ObjectDataSource).Name)
                    {
                        case "InformationRecordDS":
                            RptRootInformationRecord rptInfoRec_Cur = null;
                            // After this loop, rptInfoRec_Cur holds the last record enumerated
                            // from the source, or null if the source is empty. Only the FormStyle
                            // check below reads it.
                            foreach (RptRootInformationRecord rptIR in item as ObjectDataSource)
                            {
                                rptInfoRec_Cur = rptIR;
                            }
                            if (this.ContentSetType == EReportContentSetTypes.HeaderBand)
                            {
                                DrawInfoRecHeaderContent();
                            }
                            else if (this.ContentSetType == EReportContentSetTypes.InformationRecordGeneral)
                            {
                                // The cast expects the current row of this report to be an
                                // RptRootInformationRecord. A null row draws nothing.
                                var cur_Row = (RptRootInformationRecord)Report.GetCurrentRow();
                                if (cur_Row != null)
                                {
                                    var cur_ContentSet = cur_Row.ContentSet;
                                    if (cur_ContentSet.ContentSetType == EReportContentSetTypes.InformationRecordGeneral)
                                    {
                                        bool appendMediaItem = true;
                                        // The thumbnail is added first. The rectangle it takes up,
                                        // or an empty one when there is no image, is passed to
                                        // LoadTemplatedRows together with the full row width.
                                        var i_Adjusted = AddMediaItemToBand(cur_Row.ContentSet.Thumbnail);
                                        cur_ContentSet.LoadTemplatedRows(fAvailableRowWidth, (Report as XtraReport).StyleSheet, appendMediaItem, i_Adjusted);
                                        float top = 0;
                                        // Each template row becomes a full-width ContentRowPanel.
                                        // The running top moves down by the row's measured height
                                        // plus VerticalSpacing.
                                        foreach (var trow in cur_ContentSet.ContentRows)
                                        {
                                            var cr = new ContentRowPanel(_ReportService, fAvailableRowWidth, (Report as XtraReport).StyleSheet);
                                            cr.TopF = top;
                                            cr.AddFormFields(trow);
                                            this.Controls.Add(cr);
                                            top += cr.HeightF + VerticalSpacing;
                                        }
                                        // If the rows already reach below the thumbnail, the
                                        // citation does not need to avoid the image, so the
                                        // reserved area is dropped. For example, with image height
                                        // 120 and rows ending at 150, the citation gets the full
                                        // 650 width. With rows ending at 80 and image width 200,
                                        // it gets 450.
                                        if (top > i_Adjusted.Height)
                                            i_Adjusted = new RectangleF(0f, 0f, 0f, 0f);
                                        var srcTrow = cur_ContentSet.LoadSourceCitation(cur_Row.Source, (Report as XtraReport).StyleSheet, fAvailableRowWidth - i_Adjusted.Width);
                                        var cro = new ContentRowPanel(_ReportService, fAvailableRowWidth - i_Adjusted.Width, (Report as XtraReport).StyleSheet);
                                        // Top already includes one VerticalSpacing after the last
                                        // row, so adding two more leaves a gap of three spacings
                                        // above the citation. With the default spacing of 6, that
                                        // gap is 18.
                                        cro.TopF = top + VerticalSpacing + VerticalSpacing;
                                        cro.AddFormFields(srcTrow);
                                        this.Controls.Add(cro);
                                        top += cro.HeightF + VerticalSpacing;
                                    }
                                }
                            }
                            else if (ContentSetType == EReportContentSetTypes.InformationRecordDetails && SubjectDetailFormat == SubjDetailFormat.FormStyle && rptInfoRec_Cur?.TableColumnLayouts == null)
                            {
                                // This branch runs only for FormStyle details when the last
                                // enumerated record has no TableColumnLayouts. The panel is made
                                // visible here before the subject content is drawn.
                                this.Visible = true;
                                DrawTemplatedContent();
                            }
                            break;
                        case "SourceDS":
                            var cur_Source = (RptRootSource)Report.GetCurrentRow();
                            // When the current row is null, continue moves to the next data source
                            // and skips the rest of this case.
                            if (cur_Source == null)
                                continue;
                            var cur_Src_ContentSet = cur_Source.ContentSet;
                            // The Source, ResearchProject, ResearchObjective and ResearchTask
                            // cases build the same layout: a thumbnail, then stacked rows. Each
                            // case differs only in the row type it casts to and the ContentSetType
                            // it needs.
                            if (this.ContentSetType == EReportContentSetTypes.Source)
                            {
                                bool appendMediaItem = true;
                                var i_Adjusted = AddMediaItemToBand(cur_Source.ContentSet.Thumbnail);
                                cur_Src_ContentSet.LoadTemplatedRows(fAvailableRowWidth, (Report as XtraReport).StyleSheet, appendMediaItem, i_Adjusted);
                                float top = 0;
                                foreach (var trow in cur_Src_ContentSet.ContentRows)
                                {
                                    var cr = new ContentRowPanel(_ReportService, fAvailableRowWidth, (Report as XtraReport).StyleSheet);
                                    cr.TopF = top;
                                    cr.AddFormFields(trow);
                                    this.Controls.Add(cr);
                                    top += cr.HeightF + VerticalSpacing;
                                }
                            }
                            break;
                        case "ProjectDS":
                            var cur_Project = (RptRootResearchProject)Report.GetCurrentRow();
                            if (cur_Project == null)
                                continue;
                            var cur_Prj_ContentSet = cur_Project.ContentSet;
                            if (this.ContentSetType == EReportContentSetTypes.ResearchProject)
                            {
                                bool appendMediaItem = true;
                                var i_Adjusted = AddMediaItemToBand(cur_Project.ContentSet.Thumbnail);
                                cur_Prj_ContentSet.LoadTemplatedRows(fAvailableRowWidth, (Report as XtraReport).StyleSheet, appendMediaItem, i_Adjusted);
                                float top = 0;
                                foreach (var trow in cur_Prj_ContentSet.ContentRows)
                                {
                                    var cr = new ContentRowPanel(_ReportService, fAvailableRowWidth, (Report as XtraReport).StyleSheet);
                                    cr.TopF = top;
                                    cr.AddFormFields(trow);
                                    this.Controls.Add(cr);
                                    top += cr.HeightF + VerticalSpacing;
                                }
                            }
                            break;
                        case "ResearchObjectiveDS":
                            var cur_Objective = (RptRootResearchObjective)Report.GetCurrentRow();
                            if (cur_Objective == null)
                                continue;
                            var cur_Obj_ContentSet = cur_Objective.ContentSet;
                            if (this.ContentSetType == EReportContentSetTypes.ResearchObjective)
                            {
                                bool appendMediaItem = true;
                                var i_Adjusted = AddMediaItemToBand(cur_Objective.ContentSet.Thumbnail);
                                cur_Obj_ContentSet.LoadTemplatedRows(fAvailableRowWidth, (Report as XtraReport).StyleSheet, appendMediaItem, i_Adjusted);
                                float top = 0;
                                foreach (var trow in cur_Obj_ContentSet.ContentRows)
                                {
                                    var cr = new ContentRowPanel(_ReportService, fAvailableRowWidth, (Report as XtraReport).StyleSheet);
                                    cr.TopF = top;
                                    cr.AddFormFields(trow);
                                    this.Controls.Add(cr);
                                    top += cr.HeightF + VerticalSpacing;
                                }
                            }
                            break;
                        case "ResearchTaskDS":
                            var cur_Task = (RptRootResearchTask)Report.GetCurrentRow();
                            if (cur_Task == null)
                                continue;
                            var cur_Tsk_ContentSet = cur_Task.ContentSet;
                            if (this.ContentSetType == EReportContentSetTypes.ResearchTask)
                            {
                                bool appendMediaItem = true;
                                var i_Adjusted = AddMediaItemToBand(cur_Task.ContentSet.Thumbnail);
                                cur_Tsk_ContentSet.LoadTemplatedRows(fAvailableRowWidth, (Report as XtraReport).StyleSheet, appendMediaItem, i_Adjusted);
                                float top = 0;
                                foreach (var trow in cur_Tsk_ContentSet.ContentRows)
                                {
                                    var cr = new ContentRowPanel(_ReportService, fAvailableRowWidth, (Report as XtraReport).StyleSheet);
                                    cr.TopF = top;
                                    cr.AddFormFields(trow);
                                    this.Controls.Add(cr);
                                    top += cr.HeightF + VerticalSpacing;
                                }
                            }
                            break;
                        default:
                            break;
                    }
                }

            }
            base.OnBeforePrint(e);
        }

        /// <summary>
        /// Adds the thumbnail as a zoomed picture box in the top-right corner and returns the area
        /// it covers. With WidthF 650 and an image width of 200, the image is placed at left 450.
        /// </summary>
        private RectangleF AddMediaItemToBand(RptImage media)
        {
            // An image is added only when there are image bytes and a positive width. A null media
            // item, missing or empty bytes, or a zero width all return an empty rectangle instead.
            if (media != null && media.Image != null && media.Image.Length > 0 && media.ImageWidth > 0f)
            {
                float left = WidthF - media.ImageWidth;
                XRPictureBox pb = new XRPictureBox
                {
                    ImageSource = new ImageSource(false, media.Image),
                    LocationF = new System.Drawing.PointF(left, 0),
                    SizeF = new System.Drawing.SizeF(media.ImageWidth, media.ImageHeight),
                    Sizing = ImageSizeMode.ZoomImage,
                    AnchorHorizontal = HorizontalAnchorStyles.Right,
                    CanShrink = true,
                    CanGrow = false,
                    ImageAlignment = ImageAlignment.TopRight,
                    UseImageResolution = false
                };
                Controls.Add(pb);
                // The returned rectangle matches the picture box exactly. Its height comes from
                // ImageHeight, which is not checked here.
                return new RectangleF(left, 0f, media.ImageWidth, media.ImageHeight);
            }
            return new RectangleF(0f, 0f, 0f, 0f);
        }

        /// <summary>
        /// Adds a single bordered label at the panel's origin, spanning the full width. It shows
        /// the record title with the "Title" style from the stylesheet.
        /// </summary>
        private void DrawInfoRecHeaderContent()
        {
            RptRootInformationRecord cur_Row = (RptRootInformationRecord)Report.GetCurrentRow();
            if (cur_Row != null)
            {
                XRLabel txt = new XRLabel()
                {
                    Text = cur_Row.InfoRecTitle,
                    WidthF = this.WidthF,
                    StyleName = "Title",
                    TopF = 0,
                    LeftF = 0,
                    AnchorHorizontal = HorizontalAnchorStyles.Left,
                    Borders = BorderSide.All
                };
                this.Controls.Add(txt);
            }
        }

        /// <summary>
        /// Used only for FormStyle subject details. The current row must be an RptInfoRecSubject,
        /// and Report must be a DetailReportBand whose owning report supplies the stylesheet.
        /// </summary>
        private void DrawTemplatedContent()
        {
            var cur_Row = (RptInfoRecSubject)Report.GetCurrentRow();
            if (cur_Row != null)
            {
                bool appendMediaItem = true;
                // No thumbnail is reserved here, so the rows are templated for the full panel
                // width with an empty rectangle.
                cur_Row.ContentSet.LoadTemplatedRows(this.WidthF, (((DetailReportBand)Report).Report as XtraReport).StyleSheet, appendMediaItem, new RectangleF(0f, 0f, 0f, 0f));

                float top = 0;
                // The heading reads "SubjectName [SubjectID]". The templated rows start right
                // below the heading's height, with no spacing added.
                XRLabel txt = new XRLabel()
                {
                    Text = string.Format("{0} [{1}]", cur_Row.SubjectName, cur_Row.SubjectID.ToString()),
                    TextAlignment = TextAlignment.MiddleLeft,
                    WidthF = this.WidthF,
                    StyleName = "SubTitle",
                    TopF = top,
                    LeftF = 0
                };
                Controls.Add(txt);
                top = txt.HeightF;
                foreach (var trow in cur_Row.ContentSet.ContentRows)
                {
                    var cr = new ContentRowPanel(_ReportService, this.WidthF, (((DetailReportBand)Report).Report as XtraReport).StyleSheet);
                    cr.TopF = top;
                    cr.AddFormFields(trow);
                    this.Controls.Add(cr);
                    top += cr.HeightF + VerticalSpacing;
                }
            }
        }
        #endregion
    }
}
