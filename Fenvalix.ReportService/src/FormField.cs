/*
 * Holds the data and layout metrics of one form field as a mutable object. Panel-building code
 * reads it and also writes back adjusted positions, heights and labels. The constructor records
 * placement, text and reporting details. CloneCopy gives a separate object that can be changed
 * without touching the source field.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.UI;
using System.Drawing;

namespace Fenvalix.ReportService {
	public class FormField {
		public int FieldDisplayOrder { get; set; }
		public int DisplayRowNum { get; set; }
		public long InfoTypeCode { get; set; }
		public EInfoValueType InfoValueType { get; set; }

		public string Label { get; set; } = string.Empty;
		public string Text { get; set; } = string.Empty;
		public Font TextFont { get; set; } 
		public Font LabelFont { get; set; }

		/// <summary>
		/// Defaults to 150 until the layout code sets its own minimum.
		/// </summary>
		public float MinWidth { get; set; } = 150;
		public EReportPriority ReportPriority { get; set; }
		public string ReportingLabel { get; set; }
        public bool HasValues { get; set; }

		private IDataService _DataService;
		/// <summary>
		/// dataOrder is stored as Column and row as Row. FieldDisplayOrder and DisplayRowNum start
		/// at -1 until the layout code assigns them. Text and Label take the arguments as given,
		/// which replaces their empty-string defaults.
		/// </summary>
		public FormField(int dataOrder, int row, string text, string label, EReportPriority reportPriority, string rptLabel) {
			this.FieldDisplayOrder = -1;
			this.DisplayRowNum = -1;

			this.ReportPriority = reportPriority;
			this.ReportingLabel = rptLabel;
			Text = text;
			Label = label;
			Row = row;
            Column = dataOrder;
		
		}
				
		/// <summary>
		/// Passes Column back in as dataOrder, so Row and Column round-trip, and then copies each
		/// other property. Fonts, brushes and styles are reference types, so the copy shares them
		/// with the original rather than owning duplicates.
		/// </summary>
		public FormField CloneCopy() {
			FormField copy = new FormField(Column, Row, Text, Label, ReportPriority, ReportingLabel);
			copy.TextFont = this.TextFont;
			copy.ControlWidth = this.ControlWidth;
			copy.FieldWidth = this.FieldWidth;
			copy.InfoTypeCode = this.InfoTypeCode;
			copy.InfoValueType = this.InfoValueType;
			copy.LabelBrush = this.LabelBrush;
			copy.LabelFont = this.LabelFont;
			copy.LabelHeight = this.LabelHeight;
			copy.LabelStyle = this.LabelStyle;

            copy.ColumnWidth = this.ColumnWidth;
            copy.Checked = this.Checked;
            copy.MaxWidth = this.MaxWidth;
            copy.MinWidth = this.MinWidth;
            copy.HasValues = this.HasValues;
			copy.X = this.X;
			copy.Y = this.Y;
			copy.FieldDisplayOrder = this.FieldDisplayOrder;
			copy.DisplayRowNum = this.DisplayRowNum;
			copy.DrawRow = this.DrawRow;
			copy.YAnchor = this.YAnchor;
			copy.XAnchor = this.XAnchor;
			copy.TextBoxHeight = this.TextBoxHeight;
			copy.TextBrush = this.TextBrush;
			copy.TextFont = this.TextFont;
			copy.TextStyle = this.TextStyle;
			copy.IsMemoField = this.IsMemoField;
			return copy;
		
		}
		public float MaxWidth { get; set; }
		public float ColumnWidth { get; set; }

		public int Row { get; set; }
		public int Column { get; set; }
		public bool? Checked { get; set; }
		public SolidBrush TextBrush { get; set; }
		public SolidBrush LabelBrush { get; set; }
		public XRControlStyle LabelStyle { get; set; }
		public XRControlStyle TextStyle { get; set; }
		public int DrawRow { get; set; }
		public double ControlWidth { get; set; }
		public float FieldWidth { get; set; }
		public float TextBoxHeight { get; set; }
		public float LabelHeight { get; set; }
		public float XAnchor { get; set; }
		public float YAnchor { get; set; }
		public float X { get; set; }
		public float Y { get; set; }
		public bool IsMemoField { get; set; }



	}

}
