/*
 * Places form fields left to right in one row of a report content set, keeping WidthF as the used
 * width and MaxRowWidth as the limit. AddContentToRow gives each placed field its X position,
 * display order and row number, and returns the fields that did not fit through OverflowFields.
 * NormalizeRowFields then works out the row's height, anchors and bounds from the placed fields,
 * so it belongs after all fields have been added.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Fenvalix.DataService;

namespace Fenvalix.ReportService {
    public class TemplatedContentRow {
        public List<FormField> RowFields { get; set; } = null;
        public int RowNum { get; set; } = 0;
        public int SetIndex { get; set; } = -1;
        public bool IsDetail { get; set; } = false;
        public float HeightF { get; set; } = 0;
        public float WidthF { get; set; } = 0;
        public bool IsContinued { get; set; } = false;
        public float MaxRowWidth { get; set; } = 0;
        public bool IsHeader { get; set; } = false;
        public float HorizontalSpacing { get; set; } = 10F;
        public RectangleF RowBounds { get; set; } = RectangleF.Empty;

        private bool newFieldRowMustFit = false;
        private IDataService _DataService;

        public TemplatedContentRow(int rownum, int setIndex, Fenvalix.Common.EReportContentSetTypes contentType, float maxWidth) {
            this.SetIndex = setIndex;
            this.RowNum = rownum;
            // Only InformationRecordDetails content marks a row as a detail row.
            this.IsDetail = contentType == Fenvalix.Common.EReportContentSetTypes.InformationRecordDetails ? true : false;
            this.IsContinued = false;
            this.RowFields = new List<FormField>();
            this.MaxRowWidth = maxWidth;
            this.WidthF = 0;
        }

        public bool AddContentToRow(List<FormField> resizedFields, out List<FormField> OverflowFields) {
            OverflowFields = new List<FormField>();
            // The all-or-nothing check runs only on a row that already holds fields. For example,
            // with MaxRowWidth 500, WidthF 200, two fields 100 wide and spacing 10, the sum is 220
            // + 200 = 420, which is under 500, so the fields are placed. If the check fails,
            // nothing is placed, OverflowFields stays empty and the method returns false. An empty
            // row instead places fields one by one and overflows the rest.
            bool formFieldMustFit = this.WidthF > 0 ? true : false;
            bool fieldMustFit = true;
            this.IsContinued = false;

            if (formFieldMustFit) {
                float rowWidthNew = 0;
                foreach (var frmFld in resizedFields) {
                    rowWidthNew += frmFld.FieldWidth + this.HorizontalSpacing;
                }
                fieldMustFit = (this.MaxRowWidth > 0 && (rowWidthNew + this.WidthF < this.MaxRowWidth)) ? true : false;
            }

            if (fieldMustFit) {
                foreach (var frmFld in resizedFields) {
                    // A placed memo field sets WidthF to MaxRowWidth, so every field with positive
                    // width after it overflows.
                    if (frmFld.IsMemoField) {
                        //If we have a memo field that can take up the whole row...just give it that, don't mess with he rest yet.

                        if ((IsContinued == false) && ((frmFld.FieldWidth + this.WidthF) < MaxRowWidth)) {
                            frmFld.FieldDisplayOrder = RowFields.Count;
                            frmFld.DisplayRowNum = RowNum;
                            frmFld.X = this.WidthF;
                            frmFld.Y = 0;
                            this.WidthF = MaxRowWidth;
                            this.RowFields.Add(frmFld);
                        } else {
                            // After the first overflow, IsContinued stays true, so every later
                            // field also overflows and the original order is kept.
                            IsContinued = true;
                            OverflowFields.Add(frmFld);
                        }
                    } else {
                        // Fields ranked below Low are neither placed nor returned in
                        // OverflowFields.
                        if (frmFld.ReportPriority >= Fenvalix.Common.EReportPriority.Low) {

                            if ((IsContinued == false) && ((frmFld.FieldWidth + this.HorizontalSpacing + this.WidthF) < MaxRowWidth)) {
                                frmFld.FieldDisplayOrder = this.RowFields.Count;
                                frmFld.DisplayRowNum = RowNum;
                                frmFld.X = this.WidthF;
                                frmFld.Y = 0;
                                this.WidthF += (frmFld.FieldWidth + this.HorizontalSpacing);
                                this.RowFields.Add(frmFld);
                            } else {
                                IsContinued = true;
                                OverflowFields.Add(frmFld);
                            }
                        }
                    }
                }
            }
            return fieldMustFit;
        }

        public void NormalizeRowFields() {
            float height = 0;
            var maxTextBoxHeight = 0F;
            var maxLabelheight = 0F;
            foreach (var fld in this.RowFields) {
                height = Math.Max(height, fld.TextBoxHeight + fld.LabelHeight + 2);
                maxTextBoxHeight = Math.Max(maxTextBoxHeight, fld.TextBoxHeight);
                maxLabelheight = Math.Max(maxLabelheight, fld.LabelHeight);
            }

            foreach (var fld in this.RowFields) {
                // Every field is anchored at the tallest text box height so the fields line up.
                fld.YAnchor = maxTextBoxHeight;
                fld.XAnchor = fld.X;
            }
            // The height combines the tallest text box and the tallest label, from any fields,
            // plus 2. For example, one field with text box 20 and label 10 and another with text
            // box 15 and label 14 give 20 + 14 + 2 = 36.
            this.HeightF = maxTextBoxHeight + maxLabelheight + 2;
            this.RowBounds = new RectangleF(0, 0, WidthF, HeightF);
        }

    }
}
