using System;
using System.Windows;
using System.Windows.Media.Animation;

namespace Fenvalix.Common
{
    /// <summary>
    /// Animates a double dependency property to a value; when done the value is set plainly (the
    /// animation removed) and completedEvent is called.
    /// </summary>
    public static class AnimationHelper
    {
        public static void StartAnimation(UIElement animatableElement, DependencyProperty dependencyProperty, double toValue, double animationDurationSeconds, EventHandler completedEvent)
        {
            double fromValue = (double)animatableElement.GetValue(dependencyProperty);
            DoubleAnimation animation = new DoubleAnimation(fromValue, toValue, new Duration(TimeSpan.FromSeconds(animationDurationSeconds)));
            animation.Completed += (sender, e) =>
            {
                // Hand the final value over from the animation to the property itself.
                CancelAnimation(animatableElement, dependencyProperty);
                animatableElement.SetValue(dependencyProperty, toValue);
                completedEvent?.Invoke(sender, e);
            };
            animatableElement.BeginAnimation(dependencyProperty, animation);
        }

        public static void CancelAnimation(UIElement animatableElement, DependencyProperty dependencyProperty)
        {
            animatableElement.BeginAnimation(dependencyProperty, null);
        }
    }
}
