namespace FieldList_Tooltips
{
    using System;
    using System.Windows.Data;
    using DevExpress.Xpf.Reports.UserDesigner.FieldList;
    
    /// <summary>Represents an object that converts the Field List node to a tooltip text.</summary>
    public class FieldListNodeToTooltipTextConverter : System.Windows.Markup.MarkupExtension, IValueConverter {

        /// <summary>See the <see cref="IValueConverter.Convert"/> method.</summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            // Any value that is not a field list node gives a null tooltip, so nothing is shown.
            var fieldListNode = value as FieldListNodeBase;
            return fieldListNode?.Description;
        }

        /// <summary>See the <see cref="IValueConverter.ConvertBack"/> method.</summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            // The converter is one-way; tooltip text never maps back to a node.
            throw new NotSupportedException();
        }

        /// <summary>Returns the current instance of the <see cref="FieldListNodeToTooltipTextConverter"/> as the result.</summary>
        /// <param name="serviceProvider">An object that can provide services for the markup extension.</param>
        /// <returns>The current instance of the <see cref="FieldListNodeToTooltipTextConverter"/>.</returns>
        public override object ProvideValue(System.IServiceProvider serviceProvider) {
            // Returning itself lets XAML use the converter inline as a markup extension without
            // declaring a resource.
            return this;
        }
    }
}
