/*
 * Sets the format of a header cell, with defaults applied by property initializers: black border
 * of width 1, centered text, 10-point Segoe UI normal font, white background, black text, padding
 * of 2 and no margin.
 */
namespace Fenvalix.Models
{
    using System.Windows;

    public class HeaderCellFormat
    {
        public double Angle { get; set; } = 0;

        /// <summary>
        /// This has no initializer, so it takes the default value of the TextWrapping enum.
        /// </summary>
        public TextWrapping TextWrapping { get; set; }

        /// <summary>
        /// Colors are kept as names in strings rather than brushes, so something else has to
        /// convert them before WPF can use them.
        /// </summary>
        public string BorderBrush { get; set; } = "Black";

        public Thickness BorderThickness { get; set; } = new Thickness(1);

        public TextAlignment HAlign { get; set; } = TextAlignment.Center;

        public VerticalAlignment VAlign { get; set; } = VerticalAlignment.Center;

        public string FontFamily { get; set; } = "Segoe UI";

        public double FontSize { get; set; } = 10;

        public FontWeight FontWeight { get; set; } = FontWeights.Normal;

        public FontStyle FontStyle { get; set; } = FontStyles.Normal;

        public string BackgroundColor { get; set; } = "White";

        public string ForegroundColor { get; set; } = "Black";

        public Thickness Padding { get; set; } = new Thickness(2);

        public Thickness Margin { get; set; } = new Thickness(0);
    }
}
