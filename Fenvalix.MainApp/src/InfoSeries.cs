/*
 * Defines a chart point carrying an extra hint string, and a named category grouping such points
 * in an observable collection for chart binding.
 */
using DevExpress.Xpf.Charts;
using System.Collections.ObjectModel;

namespace Fenvalix.MainApp
{
    public class HintedSeriesPoint : SeriesPoint
    {
        public string HintText { get; set; }

        /// <summary>
        /// Hint defaults to an empty string, so points built without one carry "" rather than null.
        /// </summary>
        public HintedSeriesPoint(string Arg, double val, string Hint = "")
        {
            this.Argument = Arg;
            this.Value = val;
            this.HintText = Hint;
        }

    }

    public class InfoSeries
    {
        public string Category { get; set; }
        public ObservableCollection<HintedSeriesPoint> Values { get; set; }

    }
}
