/*
 * Shows a numeric rating as a row of small icons that are rebuilt on every print. The sign of
 * RatingValue chooses the icon: a star for positive values and a cancel symbol for negative ones.
 * Its absolute value sets how many icons appear, and zero shows none. The icons are 16×16 picture
 * boxes taken from the report service's SVG collection. They are placed left to right starting at
 * x = 5, each one 18 units after the previous one.
 */
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.Utils.Serializing;
using System;
using System.ComponentModel;
using System.Drawing;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Drawing;
using DevExpress.XtraReports;
using DevExpress.XtraReports.Expressions;
using DevExpress.XtraReports.UI;

namespace Fenvalix.ReportService
{
    [
    ToolboxItem(true),
    DefaultBindingProperty("RatingValue"),
    DisplayName("User Rating"),
    DevExpress.Utils.Design.ToolboxSvgImage("Fenvalix.ReportService.Resources.rating_star.svg, Fenvalix.ReportService"),
    DefaultBindableProperty("RatingValue")]
    public class XRRatingPanel : XRPanel
    {
        #region Constructor & Initializer
        /// <summary>
        /// Makes RatingValue and StarAlignment available to expression bindings evaluated in
        /// BeforePrint, at positions 0 and 1.
        /// </summary>
        static XRRatingPanel()
        {
            string[] events = new string[] { "BeforePrint" };
            ExpressionBindingDescriptor.SetPropertyDescription(typeof(XRRatingPanel), "RatingValue", new ExpressionBindingDescription(events, 0, null, ""));
            ExpressionBindingDescriptor.SetPropertyDescription(typeof(XRRatingPanel), "StarAlignment", new ExpressionBindingDescription(events, 1, null, ""));
        }

        /// <summary>
        /// The panel cannot grow, can shrink, has no border and has a transparent background, so
        /// only the icons show.
        /// </summary>
        public XRRatingPanel()
        {
            this.CanShrink = true;
            this.CanGrow = false;
            this.Borders = BorderSide.None;
            this.BackColor = Color.Transparent;
        }
        #endregion
        #region Properties
        /// <summary>
        /// Any int is stored as given. The description names a range of −4 to +4, but the setter
        /// does not clamp the value.
        /// </summary>
        int _ratingValue = 0;
        [
        DefaultValue(0),
        DisplayName("Rating Value"),
        Description("The assigned user rating (-4 to +4)"),
        XtraSerializableProperty]
        public int RatingValue
        {
            get { return _ratingValue; }
            set { _ratingValue = value; }
        }

        [Browsable(false), EditorBrowsable(EditorBrowsableState.Never)]
        public override string Text { get; set; }
        /// <summary>
        /// Applied to every icon as its image alignment.
        /// </summary>
        [
        DefaultValue(ImageAlignment.Default),
        DisplayName("Star Image Alignment"),
        Description("Position of the image within the control."),
        XtraSerializableProperty]
        public ImageAlignment StarAlignment { get; set; }
        #endregion

        protected override void OnBeforePrint(System.ComponentModel.CancelEventArgs e)
        {
            base.OnBeforePrint(e);
            var _ReportService = ReportService.Instance;
            // Icons left from the previous row are removed first. If the service instance is null,
            // the panel prints empty.
            Controls.Clear();
            if (_ReportService != null)
            {
                // The sign is saved before the value is made absolute. The absolute value is kept
                // in a local count, so RatingValue keeps its sign for later print passes.
                bool isNegative = RatingValue < 0;
                int iconCount = Math.Abs(RatingValue);
                float pbWidth = 5, pbY = 0;
                for (int i = 0; i < iconCount; i++)
                {
                    // Icon i is placed at x = 5 + 18·i, which leaves a 2-unit gap between 16-wide
                    // icons. For example, a rating of 3 puts icons at x 5, 23 and 41.
                    var pbLocation = new PointF(pbWidth + i * 18, pbY);
                    XRPictureBox pb;
                    if (isNegative)
                    {
                        // Negative ratings use the "symbol-cancel" image from the service's SVG
                        // collection.
                        pb = new XRPictureBox()
                        {
                            ImageSource = new ImageSource(_ReportService.GetSvgCollection()["symbol-cancel"]),
                            LocationF = pbLocation,
                            SizeF = new SizeF(16, 16),
                            ImageAlignment = StarAlignment,
                            Sizing = ImageSizeMode.AutoSize,
                            Padding = new PaddingInfo(GraphicsUnit.World)

                        };
                    }
                    else
                    {
                        // Positive ratings use the "star_gr" image.
                        pb = new XRPictureBox()
                        {
                            ImageSource = new ImageSource(_ReportService.GetSvgCollection()["star_gr"]),
                            LocationF = pbLocation,
                            SizeF = new SizeF(16, 16),
                            ImageAlignment = StarAlignment,
                            Sizing = ImageSizeMode.AutoSize,
                            Padding = new PaddingInfo(GraphicsUnit.World)

                        };
                    }
                    Controls.Add(pb);
                }
            }
        }
    }
}
