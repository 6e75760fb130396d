/*
 * Builds the report panel for one form field. The constructor sizes and places the panel from the
 * field's metrics and then rewrites the field's X and Y into offsets inside the panel.
 * BuildFieldPanel then picks a builder from the field's value type and info type code, and that
 * builder adds the child controls at those offsets. The FormField object is shared and changed in
 * place: X, Y, Label, ReportingLabel, TextBoxHeight, LabelHeight and IsMemoField may differ once
 * the constructor returns. The offsets must be rewritten before BuildFieldPanel runs, because
 * every builder positions its children from field.X and field.Y.
 */
using System;
using System.Drawing;
using DevExpress.Drawing;
using DevExpress.Utils;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Drawing;
using DevExpress.XtraReports.UI;
using DevExpress.XtraPrinting.NativeBricks;
using Fenvalix.Common;

namespace Fenvalix.ReportService {
	public class FieldContentPanel : XRPanel {
		private IReportService _reportService;
		private XRControlStyle _controlStyle;

		public FieldContentPanel(FormField field, XRControlStyle controlStyle)
		{
			_reportService = ReportService.Instance;
			this.WidthF = field.FieldWidth;
			// The default height is the text box, then a 2-unit gap, then the caption. This
			// matches the layout in AddXRField, where the rule sits at TextBoxHeight and the
			// caption starts at TextBoxHeight + 2.
			this.HeightF = field.TextBoxHeight + field.LabelHeight + 2;
			this.LeftF = field.X;
			this.TopF = field.Y;

			// When the anchor lies below the text box height, the content is pushed down so the
			// text box ends at the anchor. For example, YAnchor 40 and TextBoxHeight 25 add 15 to
			// the height and start the children at Y 15. Otherwise the children start at the top
			// of the panel.
			if(field.YAnchor > field.TextBoxHeight)
			{
				this.HeightF += field.YAnchor - field.TextBoxHeight;
				// This has to come after TopF has taken the field's original Y, because it
				// overwrites that value with an offset inside the panel.
				field.Y = field.YAnchor - field.TextBoxHeight;
			}
			else
			{
				field.Y = 0;
			}
			
			

			this.BoundsF = new RectangleF(this.LeftF, this.TopF, this.WidthF, this.HeightF);
			this.CanShrink = true;
			this.CanGrow = false;
			this.CanPublishOptions.AllFormats = true;

			_controlStyle = controlStyle;
			// A default style is used so that the builders can always read ForeColor for the rule
			// lines.
			if (_controlStyle == null)
				_controlStyle = new XRControlStyle();
			
			// LeftF has already taken the original X, so from here on the children are placed
			// relative to the panel's left edge.
			field.X = 0;

			BuildFieldPanel(field);
		}

		private void BuildFieldPanel(FormField field)
		{
			// Integer fields with one of the rating codes become icon ratings. Boolean fields
			// become a checkbox. String fields with a listed memo code become a label-beside-text
			// memo, and code 7000 becomes markup text. Every other combination gets the plain
			// text-rule-caption layout.
			switch(field.InfoValueType)
			{
				case EInfoValueType.Integer:
					switch(field.InfoTypeCode)
					{
						case Constants.DOC_USER_RATING_INFOTYPECODE: //rating
						case Constants.RESEARCH_PRIORITY_INFOTYPECODE: //rating
						case Constants.RESEARCH_USERRATING_INFOTYPECODE: //rating
							AddXRRatingField(field);
							break;
						default:
							AddXRField(field);
							break;
					}
					break;
				case EInfoValueType.Boolean:
					AddXRCheckbox(field);
					break;
				case EInfoValueType.String:
					switch(field.InfoTypeCode)
					{
						case 62454807022302365: //memo field
						case 50922524713898100: //memo field
						case 50922524713898680: //memo field
						case 50922524714162516: //memo field
						case 79700168046006645: //memo field
						case 118969111420205288: //memo field
						case 119166288842598246: //memo field
						case 119166352108311352: //memo field
						case 77446893406756347: //memo field
						case 80885580334866181: //memo field
						case 80885592360910500: //memo field
						case 79769288290518896: //memo field
						case 119174612385654485: //memo field
						case 119174669407506267: //memo field
						case 118969086846357294: //memo field
						case 119245636484868673: //memo field
						case 119245699087927050: //memo field
						case 119245710137088691: //memo field
						case 119245721541638989: //memo field
						case 119245733027761462: //memo field
						case 130149200491573633: //memo field
						case 130149239476454840: //memo field
						case 130149252175074644: //memo field
						case 130149387297795389: //memo field
						case 130149401593291340: //memo field
						case 130149412972962956: //memo field
						case 130149422459603305: //memo field
						case 130149555423680286: //memo field
							AddXRMemoField(field);
							break;
						case 7000:
							AddXRRichText(field);
							break;
						default:
							AddXRField(field);
							break;
					}
					break;

				
				default:
					AddXRField(field);
					break;

			}
		}


		/// <summary>
		/// Stacks three controls: the value text at TextBoxHeight tall, a 1-unit rule directly
		/// beneath it in the style's fore colour, and the caption 2 units below the rule,
		/// LabelHeight tall.
		/// </summary>
		private void AddXRField(FormField formField)
		{
			RectangleF bounds = new RectangleF(formField.X, formField.Y, formField.FieldWidth, (float)(formField.TextBoxHeight));

			XRLabel fieldLabel = new XRLabel {
				Text = formField.Text,
				StyleName = "Normal",
				BoundsF = bounds,
				Multiline = true,
				WordWrap = true
			};

			this.Controls.Add(fieldLabel);

			//line
			XRLine line = new XRLine() {
				ForeColor = _controlStyle.ForeColor,
				LineDirection = LineDirection.Horizontal,
				LineStyle = DXDashStyle.Solid,
				LineWidth = 1,
				BoundsF = new RectangleF(formField.X, formField.Y + formField.TextBoxHeight, formField.FieldWidth, 1)
			};

			this.Controls.Add(line);

			RectangleF lbounds = new RectangleF(formField.X, formField.Y + formField.TextBoxHeight + 2, formField.FieldWidth, (float)(formField.LabelHeight));

			XRLabel labelCtrl = new XRLabel {
				Text = formField.Label,
				StyleName = "Label",
				BoundsF = lbounds
			};

			this.Controls.Add(labelCtrl);
		}

		/// <summary>
		/// Places the caption in a column of ColumnWidth on the left and the value text to its
		/// right, and lets both grow with their content. The colon added to Label and
		/// ReportingLabel, and the IsMemoField flag, stay on the field object after the panel is
		/// built.
		/// </summary>
		private void AddXRMemoField(FormField formField)
		{
			if (!string.IsNullOrEmpty(formField.Label) && !formField.Label.EndsWith(":"))
				formField.Label += ":";

			if (!string.IsNullOrEmpty(formField.ReportingLabel) && !formField.ReportingLabel.EndsWith(":"))
				formField.ReportingLabel += ":";

			formField.IsMemoField = true;

			RectangleF lbounds = new RectangleF(formField.X, formField.Y, formField.ColumnWidth, (float)(formField.LabelHeight));
		
			XRLabel labelCtrl = new XRLabel {
				Text = formField.Label,
				StyleName = "Label",
				BoundsF = lbounds,
				AllowMarkupText = true,
				Multiline = true,
				WordWrap = true,
				CanGrow = true,
				CanShrink = true
			};
			if (!string.IsNullOrEmpty(labelCtrl.Text) && !labelCtrl.Text.EndsWith(":"))
				labelCtrl.Text += ":";

			this.Controls.Add(labelCtrl);

			// Gives the memo text at least 30 units of height. The raised value is written back to
			// the field.
			if(formField.TextBoxHeight < 30)
			{
				formField.TextBoxHeight = 30;
			}
			// The text starts 5 units past the caption column. For example, X 0 and ColumnWidth
			// 120 put it at 125.
			RectangleF bounds = new RectangleF(formField.X + formField.ColumnWidth + 5, formField.Y, formField.FieldWidth, formField.TextBoxHeight );
			string fieldText = formField.Text;

			XRLabel textCtrl = new XRLabel {
				Text = fieldText,
				StyleName = "Normal",
				BoundsF = bounds,
				AllowMarkupText = true,
				Multiline = true,
				WordWrap = true,
				CanGrow = true,
				CanShrink = true
			};


			this.Controls.Add(textCtrl);

			// The panel is resized from the controls just built. The height is the text height
			// plus the caption height plus 15, so a 30-unit text and a 14-unit caption give 59.
			this.WidthF = formField.ColumnWidth + formField.FieldWidth;
			this.HeightF = textCtrl.HeightF + labelCtrl.Height + 15;
		}

		private void AddXRDate(FormField formFieldday, FormField formFieldMonth, FormField formFieldYear)
		{ }

		private void AddXRCheckbox(FormField formField)
		{
			// Checked is true only for the text "true" in any letter case. Null or other text
			// gives false.
			formField.Checked = formField.Text?.ToLower() == "true";

            // Centres horizontally using TextBoxHeight as the box width. For example, FieldWidth
            // 100 and TextBoxHeight 18 put the box at X + 41.
            XRCheckBox checkbox = new XRCheckBox {
                Checked = formField.Checked ?? false,
                SizeF = new SizeF(18f, 18f),
                LocationF = new PointF(
                    formField.X + formField.FieldWidth / 2F - formField.TextBoxHeight / 2F,
                    formField.Y
                ),
                CanGrow = false,
                CanShrink = true
            };
            checkbox.GlyphOptions.Size = new SizeF(16,16);
            checkbox.GlyphOptions.Style = GlyphStyle.Standard;
            checkbox.GlyphOptions.Alignment = DevExpress.Utils.HorzAlignment.Center;

            this.Controls.Add(checkbox);

			// The caption sits at the same offset as in AddXRField, but no rule is drawn above it
			// here.
			RectangleF bounds = new RectangleF(formField.X, formField.Y + formField.TextBoxHeight + 2, formField.FieldWidth, (float)(formField.LabelHeight));

			XRLabel label = new XRLabel {
				Text = formField.Label,
				StyleName = "Label",
				BoundsF = bounds
			};

			this.Controls.Add(label);
		}

		/// <summary>
		/// Draws one 16-unit icon per unit of the parsed value's magnitude, stepping 18 units to
		/// the right each time. A negative value uses the "symbol-cancel" icon and any other value
		/// uses "star_bl". For example, "-3" gives three cancel icons at X, X+18 and X+36. Empty or
		/// non-numeric text draws no icons, but the rule and caption are still added.
		/// </summary>
		private void AddXRRatingField(FormField formField)
		{
			int r;

			if(!string.IsNullOrEmpty(formField.Text))
			{
				if(int.TryParse(formField.Text, out r))
				{
                    bool showRed = r < 0;
                    r = Math.Abs(r);

                    for (int i = 0; i < r; i++)
                    {
                        float xloc = formField.X + (i * 18);

                        XRPictureBox picture;
                        if (showRed)
                        {
                            picture = new XRPictureBox() {
                                ImageSource = new ImageSource(_reportService.GetSvgCollection()["symbol-cancel"]),
                                LocationF = new PointF(xloc, formField.Y),
                                SizeF = new SizeF(16, 16), // Size or scale
                                ImageAlignment = ImageAlignment.MiddleCenter,
                                Sizing = ImageSizeMode.AutoSize
                            };
                        }
						else
						{
                            picture = new XRPictureBox() {
                                ImageSource = new ImageSource(_reportService.GetSvgCollection()["star_bl"]),
                                LocationF = new PointF(xloc, formField.Y),
                                SizeF = new SizeF(16, 16), // Size or scale
                                ImageAlignment = ImageAlignment.MiddleCenter,
                                Sizing = ImageSizeMode.AutoSize
                            };
                        }

                        this.Controls.Add(picture);
                    }
                }
			}
			//line
			XRLine line = new XRLine() {
				ForeColor = _controlStyle.ForeColor,
				LineDirection = LineDirection.Horizontal,
				LineStyle = DXDashStyle.Solid,
				LineWidth = 1,
				BoundsF = new RectangleF(formField.X, formField.Y + formField.TextBoxHeight, formField.FieldWidth, 1)
			};

			this.Controls.Add(line);

			RectangleF lbounds = new RectangleF(formField.X, formField.Y + formField.TextBoxHeight + 2, formField.FieldWidth, (float)(formField.LabelHeight));

			XRLabel labelCtrl = new XRLabel {
				Text = formField.Label,
				StyleName = "Label",
				BoundsF = lbounds
			};

			this.Controls.Add(labelCtrl);

		

		}

		/// <summary>
		/// Places the optional caption on top, 20 units wider than the field, and the
		/// markup-enabled value text 4 units below it. With no caption, LabelHeight becomes -4, so
		/// the text starts exactly at Y (Y + -4 + 4). That changed LabelHeight stays on the field.
		/// Empty text adds no text control.
		/// </summary>
		private void AddXRRichText(FormField formField)
		{
			if(!string.IsNullOrEmpty(formField.Label))
			{
				RectangleF lbounds = new RectangleF(formField.X, formField.Y, formField.FieldWidth + 20, (float)(formField.LabelHeight));

				XRLabel labelCtrl = new XRLabel {
					StyleName = "Label",
					BoundsF = lbounds,
					Text = formField.Label,
					WordWrap = true,
					CanShrink = true
				};

				this.Controls.Add(labelCtrl);
			}
			else
				formField.LabelHeight = -4;

			if(!string.IsNullOrEmpty(formField.Text))
			{
				RectangleF bounds = new RectangleF(formField.X, formField.Y + formField.LabelHeight + 4, formField.FieldWidth, (float)(formField.TextBoxHeight));
				XRLabel fieldLabel = new XRLabel {
					Text = formField.Text,
					StyleName = "Normal",
					BoundsF = bounds,
					AllowMarkupText = true,
					Multiline = true,
					WordWrap = true,
					CanGrow = true,
					CanShrink = true
				};

				this.Controls.Add(fieldLabel);
			}

		}
	}

}
