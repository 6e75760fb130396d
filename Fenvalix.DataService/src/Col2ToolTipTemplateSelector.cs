/*
 * Chooses a grid tooltip template: ToolTipTemplate2 only for a TreeGridRecordVM with a non-empty
 * ToolTip, and DefToolTipTemplate2 otherwise, including for null or other item types.
 */
using Fenvalix.DataService.Wrappers;
using DevExpress.Xpf.Grid;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.DataService
{
    public class Col2ToolTipTemplateSelector : DataTemplateSelector
    {
        public DataTemplate DefToolTipTemplate2 { get; set; }
        public DataTemplate ToolTipTemplate2 { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            if (item == null) return DefToolTipTemplate2;
            TreeGridRecordVM rec = item as TreeGridRecordVM;
            if (rec == null) return DefToolTipTemplate2;

            if (!string.IsNullOrEmpty(rec.ToolTip)) return ToolTipTemplate2;
            return DefToolTipTemplate2;
        }
    }
}
