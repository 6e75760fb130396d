/*
 * Attached property that, once set on a TextBlock, shows the full text as a tooltip only while the
 * text needs more width than the block actually has. The check reruns on load and on every size
 * change.
 */
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp {
    public static class TextBlockToolTipBehavior {
        public static readonly DependencyProperty ShowOnTrimProperty =
            DependencyProperty.RegisterAttached(
                "ShowOnTrim",
                typeof(bool),
                typeof(TextBlockToolTipBehavior),
                new PropertyMetadata(false, OnShowOnTrimChanged));

        public static bool GetShowOnTrim(DependencyObject obj) => (bool)obj.GetValue(ShowOnTrimProperty);
        public static void SetShowOnTrim(DependencyObject obj, bool value) => obj.SetValue(ShowOnTrimProperty, value);

        private static void OnShowOnTrimChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) {
            // Elements other than TextBlock ignore the property.
            if (!(d is TextBlock textBlock)) return;

            textBlock.Loaded += UpdateToolTip;
            textBlock.SizeChanged += UpdateToolTip;
        }

        private static void UpdateToolTip(object sender, RoutedEventArgs e) {
            var tb = (TextBlock)sender;

            // Measure unconstrained to get "desired" width:
            tb.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));

            // Unconstrained measuring gives the width the full text wants; for example, a desired
            // 180 against an actual 120 counts as trimmed, so the text becomes the tooltip.
            bool isTrimmed = tb.DesiredSize.Width > tb.ActualWidth;

            tb.ToolTip = isTrimmed ? tb.Text : null;
        }
    }
}
