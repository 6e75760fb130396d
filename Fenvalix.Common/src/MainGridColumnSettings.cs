/*
 * Holds the serializable layout and behaviour settings for one main-grid column, such as width,
 * visibility, alignment, sorting and best-fit areas. The header text and its tooltip can be packed
 * into one string split at the first pipe character. SetHeaderTextandTip stores the two halves
 * separately. GetHeaderText and GetHeaderToolTip re-split the stored HeaderText in case it still
 * contains a pipe.
 */
using DevExpress.Xpf.Editors.Settings;
using System;
using System.Windows;

namespace Fenvalix.Common
{
    [Serializable]
    public class MainGridColumnSettings 
    {
        public int ColumnID { get; set; }
        public string HeaderText { get; set; }
        public string MappingName { get; set; }

        /// <summary>
        /// FieldName is an alias that reads and writes the same value as MappingName.
        /// </summary>
        public string FieldName
        {
            get
            {
                return MappingName;
            }
            set
            {
                MappingName = value;
            }
        }

        public double Width { get; set; }
        public bool Visible { get; set; }
        public bool IsChecked { get; set; }
        public int PositionIndex { get; set; }
        public TextAlignment TextAlignment { get; set; }
        public TextTrimming TextTrimming { get; set; }
        public bool AllowBestFit { get; set; } = true;
        public bool ShowHeaderToolTip { get; set; } 
        public int ExtendedHeight { get; set; } = 30;
        public int ToolPanelConditionType { get; set; }
        public int SortComparerType { get; set; }
        public string HeaderToolTip { get; set; }
        public double MinWidth { get; set; } = 50;
        public EInfoControlType CtrlType { get; set; }
        public int HeaderAngle { get; set; }
        public bool AllowSorting { get; set; }
        public bool AllowEditing { get; set; }
        public bool Frozen { get; set; }

        /// <summary>
        /// By default, best fit measures the header, the data cells and the footer together.
        /// </summary>
        public DevExpress.Xpf.Grid.BestFitArea BestFitArea { get; set; } = DevExpress.Xpf.Grid.BestFitArea.Header | DevExpress.Xpf.Grid.BestFitArea.View | DevExpress.Xpf.Grid.BestFitArea.Footer;
        public DevExpress.XtraGrid.ColumnSortMode SortMode { get; set; }

        public DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment DxHorizontalAlignment { get; set; }

        /// <summary>
        /// hdrText must not be null, because IndexOf is called on it directly. "Name|Full name"
        /// gives HeaderText "Name" and HeaderToolTip "Full name". Text without a pipe keeps the
        /// whole string as the header and uses the tooltip argument.
        /// </summary>
        public void SetHeaderTextandTip(string hdrText, string tooltip="")
        {
            string hdrTip;
            int pipeIdx = hdrText.IndexOf("|");
            if (pipeIdx > -1)
            {
                // A found index is always below the length, so the text after the pipe is used. It
                // is empty when the pipe is the last character, as in "Name|".
                hdrTip = (pipeIdx < hdrText.Length) ? hdrText.Substring(pipeIdx + 1) : tooltip;
                HeaderToolTip = hdrTip;
                this.HeaderText = hdrText.Substring(0, pipeIdx);
            }
            else
            {
                HeaderToolTip = tooltip;
                HeaderText = hdrText;
            }

        }

        public string GetHeaderText()
        {
            // A null HeaderText returns an empty string instead of throwing.
            string hdrStr = HeaderText ?? string.Empty;
            int pipeIdx = hdrStr.IndexOf("|");
            if (pipeIdx > -1)
            {
                hdrStr = hdrStr.Substring(0, pipeIdx);
            }
            return hdrStr;
        }

        /// <summary>
        /// Returns the text after the first pipe in HeaderText. It is empty when HeaderText is
        /// null, empty, or has no pipe.
        /// </summary>
        public string GetHeaderToolTip()
        {
            string hdrToolTip = string.Empty;
            if (!string.IsNullOrEmpty(HeaderText))
            {
                int pipeIdx = HeaderText.IndexOf("|");
                if (pipeIdx > -1)
                {
                    hdrToolTip = (pipeIdx < HeaderText.Length) ? HeaderText.Substring(pipeIdx + 1) : HeaderText;
                }
            }
            return hdrToolTip;
        }
    }
}
