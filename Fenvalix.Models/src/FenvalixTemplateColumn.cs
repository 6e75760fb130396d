/*
 * Describes one template grid column: its bound field, header text, header angle and heights,
 * width and its frozen, visible and repeating flags.
 */
namespace Fenvalix.Models
{
    public class FenvalixTemplateColumn
    {
        /// <summary>
        /// Both strings start empty rather than null, so header and binding code can read them
        /// straight away. The numeric and bool members keep their defaults of 0 and false.
        /// </summary>
        public FenvalixTemplateColumn()
        {
            FieldName = string.Empty;
            HeaderText = string.Empty;
        }

        public string FieldName { get; set; }

        public string HeaderText { get; set; }

        public double HeaderAngle { get; set; }

        public double BaseHeight { get; set; }

        public double ExtendedHeight { get; set; }

        public bool IsExtendedHeader { get; set; }

        public double ColumnWidth { get; set; }

        public bool Frozen { get; set; }

        public bool IsVisible { get; set; }

        public bool IsRepeating { get; set; }
    }
}
