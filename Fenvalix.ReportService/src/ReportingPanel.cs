/*
 * Supplies presenters that turn an XRContentPanel into printing bricks. The base presenter wraps
 * the child bricks in a PanelBrick, or returns a SeparableBrick when there are no children. The
 * design presenter returns a TextBrick instead when there are no children and, in PutStateToBrick,
 * gives such TextBricks a fixed placeholder text and a style built from their existing style. That
 * design style always uses Arial 9.75, an inset border and centred, wrapped text.
 */
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.UI;
using System.Drawing;
using System.Linq;

namespace Fenvalix.ReportService {
	internal class ContentPanelPresenter : DevExpress.XtraReports.Native.Presenters.ControlPresenter {
		protected XRContentPanel Panel { get { return (XRContentPanel)control; } }
		public ContentPanelPresenter(XRContentPanel panel)
			 : base(panel) {
		}
		public override VisualBrick CreateBrick(VisualBrick[] childrenBricks) {
			// With no child bricks the empty brick is returned; otherwise the children are added
			// in their given order.
			if (childrenBricks.Length == 0)
				return CreateEmtpyBrick();
			PanelBrick result = new PanelBrick(Panel, null);
			foreach (VisualBrick childBrick in childrenBricks)
				result.Bricks.Add(childBrick);
			return result;
		}
		protected virtual VisualBrick CreateEmtpyBrick() {
			return new DevExpress.XtraPrinting.NativeBricks.SeparableBrick(Panel, null);
		}
	}

	internal class DesignContentPanelPresenter : ContentPanelPresenter {
		/// <summary>
		/// Light grey 1-unit border on all sides, 2-unit padding at 96 dpi, and a light grey
		/// background at alpha 120.
		/// </summary>
		internal static BrickStyle GetWinControlDesignStyle() {
			return DesignContentPanelPresenter.GetDesignStyle(BorderSide.All, 1, Color.LightGray, BorderDashStyle.Solid, Color.Black, new PaddingInfo(2, 2, 2, 2, 96), Color.FromArgb(120, Color.LightGray));
		}
		static BrickStyle GetPanelDesignStyle(BrickStyle baseStyle) {
			return DesignContentPanelPresenter.GetDesignStyle(baseStyle.Sides, baseStyle.BorderWidth, baseStyle.BorderColor, baseStyle.BorderDashStyle, baseStyle.ForeColor, baseStyle.Padding, baseStyle.BackColor);
		}
		static BrickStyle GetDesignStyle(BorderSide sides, float borderWidth, Color borderColor, BorderDashStyle borderDashStyle, Color foreColor, PaddingInfo padding, Color backColor) {
			return new BrickStyle() {
				Font = new DevExpress.Drawing.DXFont("Arial", 9.75F),
				Sides = sides,
				BorderWidth = borderWidth,
				BorderColor = borderColor,
				BorderDashStyle = borderDashStyle,
				ForeColor = foreColor,
				Padding = padding,
				BackColor = backColor,
				BorderStyle = BrickBorderStyle.Inset,
				StringFormat = BrickStringFormat.Create(TextAlignment.MiddleCenter, true)
			};
		}
		public DesignContentPanelPresenter(XRContentPanel panel)
			 : base(panel) {
		}
		/// <summary>
		/// A TextBrick is returned so that PutStateToBrick has text to set.
		/// </summary>
		protected override VisualBrick CreateEmtpyBrick() {
			return new TextBrick(Panel, null);
		}
		/// <summary>
		/// Acts only on TextBricks. When the brick has no printing system, the previous style is
		/// replaced and then disposed; otherwise the new style is assigned without disposing the
		/// old one.
		/// </summary>
		public override void PutStateToBrick(VisualBrick brick, PrintingSystemBase ps) {
			var textBrick = brick as TextBrick;
			if (textBrick != null) {
				if (textBrick.PrintingSystem == null) {
					var oldStyle = textBrick.Style;
					textBrick.Style = DesignContentPanelPresenter.GetPanelDesignStyle(textBrick.Style);
					oldStyle?.Dispose();
				}
				else
					brick.Style = DesignContentPanelPresenter.GetPanelDesignStyle(textBrick.Style);
				textBrick.Text = "Templated Data Content - Fenvalix builds internally.";
			}
		}
	}
}
