/*
 * Picks the pivot grid's template for a field value: column values at the last level use
 * CenterCellTemplate, and every other field value, including row values and upper column levels,
 * uses DefaultCellTemplate.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.PivotGrid.Internal;

namespace Fenvalix.MainApp
{
    public class FieldValueTemplateSelector:DataTemplateSelector
    {
        public DataTemplate DefaultCellTemplate { get; set; }
        public DataTemplate CenterCellTemplate { get; set; }
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            FieldValueItem element = item as FieldValueItem;
            if (element.IsColumn && element.IsLastLevelItem)
            {
                    return CenterCellTemplate;
            }
            else
            {

                return DefaultCellTemplate;
            }
        }
    }
}
