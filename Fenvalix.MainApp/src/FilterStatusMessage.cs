/*
 * Reports whether a filter is set, together with tooltip text. ToolTip starts null.
 */
namespace Fenvalix.MainApp
{
    public class FilterStatusMessage
    {
        public bool FilterSet { get; set; }
        public string ToolTip { get; set; }
    }
}
