/*
 * Attached property `Path` that, when set on a `ClzDXColumn`, replaces the column's `Binding` with
 * a two-way binding to `RowData.Row.` followed by the given path. The column's `NumCaps` value
 * decides whether `capsConverter` is attached and which parameter it gets.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace Fenvalix.MainApp
{
    public static class BindingHelper
    {

        /// <summary>
        /// One converter instance is shared by every binding this helper creates.
        /// </summary>
        public static NumCapsConverter capsConverter = new NumCapsConverter();
        public static string GetPath(ClzDXColumn obj)
        {
            return (string)obj.GetValue(PathProperty);
        }

        public static void SetPath(ClzDXColumn obj, string value)
        {
            obj.SetValue(PathProperty, value);
        }

        public static readonly DependencyProperty PathProperty =
            DependencyProperty.RegisterAttached("Path", typeof(string), typeof(BindingHelper), new PropertyMetadata((d, e) =>
            {
                // A null, blank or non-string value leaves the column's current binding unchanged.
                if (!string.IsNullOrWhiteSpace(e.NewValue as string))
                {
                    // For example, path "Name" with `NumCaps` 1 binds to "RowData.Row.Name"
                    // through `capsConverter` with parameter 1.
                    switch (((ClzDXColumn)d).NumCaps)
                    {
                        case 0:
                            ((ClzDXColumn)d).Binding = new Binding("RowData.Row." + e.NewValue)
                            {
                                Mode = BindingMode.TwoWay
                            };
                            break;

                        case 1:
                            ((ClzDXColumn)d).Binding = new Binding("RowData.Row." + e.NewValue)
                            {
                                Mode = BindingMode.TwoWay,
                                Converter = capsConverter,
                                ConverterParameter = 1
                            };
                            break;

                        // Any `NumCaps` other than 0 or 1, negatives included, falls here and gets
                        // parameter 99.
                        default:
                            ((ClzDXColumn)d).Binding = new Binding("RowData.Row." + e.NewValue)
                            {
                                Mode = BindingMode.TwoWay,
                                Converter = capsConverter,
                                ConverterParameter = 99
                            };
                            break;
                    }
                }
            }));
    }

}
