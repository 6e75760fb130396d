using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Template selector for analyzer fields. It exposes a template for each area
    /// (Filters, Columns, Rows, or Values) but returns the default template for every field.
    /// </summary>
    public class FieldTypeTemplateSelector : DataTemplateSelector
    {
        /// <summary>
        /// Gets or sets the template for fields in the Column area.
        /// </summary>
        public DataTemplate ColumnAreaTemplate { get; set; }

        /// <summary>
        /// Gets or sets the template for fields in the Row area.
        /// </summary>
        public DataTemplate RowAreaTemplate { get; set; }

        /// <summary>
        /// Gets or sets the template for fields in the Data area.
        /// </summary>
        public DataTemplate DataAreaTemplate { get; set; }

        /// <summary>
        /// Gets or sets the template for fields in the Filter area.
        /// </summary>
        public DataTemplate FilterAreaTemplate { get; set; }

        /// <summary>
        /// Gets or sets the default template used when no specific template is applicable.
        /// </summary>
        public DataTemplate DefaultFieldTemplate { get; set; }

        /// <summary>
        /// Selects the template for a field.
        /// </summary>
        /// <param name="item">Field Source item to select a template for</param>
        /// <param name="container">Container element</param>
        /// <returns>The default field template, or null when there is no item</returns>
        public override DataTemplate SelectTemplate(object item, System.Windows.DependencyObject container)
        {
            // The area templates are never returned here. Every non-null field gets
            // DefaultFieldTemplate, even if that property is null.
            if (item == null)
                return null;

            // Always use the default template
            return DefaultFieldTemplate;
        }
    }
}
