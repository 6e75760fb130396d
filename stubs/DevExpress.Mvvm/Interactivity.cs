// Stands in for DevExpress.Mvvm.UI (not served here): attached behaviors and the tree helper the views use.
using System.Collections.Generic;
using System.Windows;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/mvvm", "DevExpress.Mvvm.UI")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/mvvm", "DevExpress.Mvvm.UI.Interactivity")]

namespace DevExpress.Mvvm.UI.Interactivity
{
    public abstract class Behavior : Freezable
    {
        /// <summary>
        /// Nothing in this stub sets AssociatedObject or calls OnAttached, so it stays null, unlike
        /// DevExpress, which sets both when the behavior joins an element's Behaviors.
        /// </summary>
        public DependencyObject AssociatedObject { get; }
        protected virtual void OnAttached() { }
        protected virtual void OnDetaching() { }
        protected override Freezable CreateInstanceCore() => (Freezable)System.Activator.CreateInstance(GetType());
    }

    public abstract class Behavior<T> : Behavior where T : DependencyObject
    {
        public new T AssociatedObject => (T)base.AssociatedObject;
    }

    public class BehaviorCollection : FreezableCollection<Behavior> { }

    public static class Interaction
    {
        public static readonly DependencyProperty BehaviorsProperty = DependencyProperty.RegisterAttached("Behaviors", typeof(BehaviorCollection), typeof(Interaction));
        public static BehaviorCollection GetBehaviors(DependencyObject d)
        {
            var c = (BehaviorCollection)d.GetValue(BehaviorsProperty);
            if (c == null) d.SetValue(BehaviorsProperty, c = new BehaviorCollection());
            return c;
        }
    }
}

namespace DevExpress.Mvvm.UI
{
    public static class LayoutTreeHelper
    {
        public static IEnumerable<DependencyObject> GetVisualParents(DependencyObject child)
        {
            for (var p = VisualTreeHelper.GetParent(child); p != null; p = VisualTreeHelper.GetParent(p)) yield return p;
        }
    }
}
