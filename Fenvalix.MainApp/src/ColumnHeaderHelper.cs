/*
 * Declares three attached properties that XAML can set on column headers or other elements: a
 * desired height, a custom margin, and a flag for using the custom height. The static Get/Set
 * pairs are the accessors XAML needs for attached properties. The class only stores these values
 * and computes nothing itself.
 */
using System.Windows;

namespace Fenvalix.MainApp
{
    public class ColumnHeaderHelper
    {
        public static double GetDesiredHeight(DependencyObject obj)
        {
            return (double)obj.GetValue(DesiredHeightProperty);
        }

        public static void SetDesiredHeight(DependencyObject obj, double value)
        {
            obj.SetValue(DesiredHeightProperty, value);
        }

        public static Thickness GetCustomMargin(DependencyObject obj)
        {
            return (Thickness)obj.GetValue(CustomMarginProperty);
        }

        public static void SetCustomMargin(DependencyObject obj, Thickness value)
        {
            obj.SetValue(CustomMarginProperty, value);
        }

        public static bool GetUseCustomHeight(DependencyObject obj)
        {
            return (bool)obj.GetValue(UseCustomHeightProperty);
        }

        public static void SetUseCustomHeight(DependencyObject obj, bool value)
        {
            obj.SetValue(UseCustomHeightProperty, value);
        }

        /// <summary>
        /// Defaults are 0.0 for DesiredHeight, a zero Thickness for CustomMargin and false for
        /// UseCustomHeight.
        /// </summary>
        public static readonly DependencyProperty DesiredHeightProperty =
            DependencyProperty.RegisterAttached("DesiredHeight", typeof(double), typeof(ColumnHeaderHelper), new PropertyMetadata(0.0));

        public static readonly DependencyProperty CustomMarginProperty =
            DependencyProperty.RegisterAttached("CustomMargin", typeof(Thickness), typeof(ColumnHeaderHelper), new PropertyMetadata(new Thickness(0)));

        public static readonly DependencyProperty UseCustomHeightProperty =
            DependencyProperty.RegisterAttached("UseCustomHeight", typeof(bool), typeof(ColumnHeaderHelper), new PropertyMetadata(false));
    }
}
