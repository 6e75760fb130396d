/*
 * Turns one templated row of form fields into a single report panel. The constructor fixes the
 * panel's width to the given maximum line width and starts its height at zero. AddFormFields then
 * adds one FieldContentPanel per row field and grows both the row's and this panel's height to the
 * tallest field so far. Fields keep their own positions and are not reflowed.
 */
using Fenvalix.DataService;
using System;
using System.Drawing;
using DevExpress.Drawing;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.UI;

namespace Fenvalix.ReportService {
	public class ContentRowPanel : XRPanel {
		public float HorizontalSpacing { get; set; } = 10;
		public float VerticalSpacing { get; set; } = 16;
		float _maxLineWidth;
		IReportService _reportService;
		XRControlStyleSheet _styleSheet;

		public ContentRowPanel(IReportService reportService, float maxLineWidth,XRControlStyleSheet styleSheet)
		{
			this._maxLineWidth = maxLineWidth;
			
			this.CanShrink = true;
			this.CanGrow = true;
			this.CanPublish = true;
			this.KeepTogether = true;

			this.WidthF = _maxLineWidth;

			this.HeightF = 0;
			_reportService = reportService;
            _styleSheet = styleSheet;
		}


		public void AddFormFields(TemplatedContentRow contentRow)
		{
			foreach(FormField f in contentRow.RowFields)
			{
				FieldContentPanel fieldPanel = new FieldContentPanel(f, _styleSheet["Normal"]);

				contentRow.HeightF = Math.Max(contentRow.HeightF, fieldPanel.HeightF);
				HeightF = Math.Max(HeightF, fieldPanel.HeightF);

				// Pins the panel to left 0 at its current top, so only its height changes as
				// fields are added.
				this.BoundsF = new RectangleF(0, this.TopF, this.WidthF, this.HeightF);

				this.Controls.Add(fieldPanel);
			}
		}
	}
}
