using System.Windows;

namespace Fenvalix.Common
{
    /// <summary>
    /// Allows for including an arbitrary object as an attached property on a WPF/XAML object that can be bound
    /// </summary>
    public static class ObjectTag
    {
        /// <summary>
        /// Attached as "Tag" with a null default, so an element without a set value returns null.
        /// </summary>
        public static readonly DependencyProperty TagProperty =
            DependencyProperty.RegisterAttached(
                name: "Tag",
                propertyType: typeof(object),
                ownerType: typeof(ObjectTag),
                defaultMetadata: new FrameworkPropertyMetadata(null));

        public static object GetTag(DependencyObject dependencyObject)
        {
            // Throws if dependencyObject is null; the value is stored per element.
            return dependencyObject.GetValue(TagProperty);
        }

        public static void SetTag(DependencyObject dependencyObject, object value)
        {
            dependencyObject.SetValue(TagProperty, value);
        }
    }
}
