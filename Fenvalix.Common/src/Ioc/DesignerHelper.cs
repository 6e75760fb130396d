/*
 * Tells whether code is running inside a XAML designer, working the answer out once and caching
 * it.
 */
using System.ComponentModel;
using System.Windows;

namespace Fenvalix.Common.Ioc
{
    public static class DesignerHelper
    {
        private static bool? _isInDesignMode;
        public static bool IsInDesignMode
        {
            get
            {
                // A null cache means not yet computed. The first read takes the default of
                // IsInDesignModeProperty as registered for FrameworkElement, which the designer
                // sets to true; later reads return the cached value.
                if (!_isInDesignMode.HasValue)
                {
                    DependencyProperty prop = DesignerProperties.IsInDesignModeProperty;
                    _isInDesignMode = (bool)DependencyPropertyDescriptor
                        .FromProperty(prop, typeof(FrameworkElement))
                        .Metadata.DefaultValue;
                }

                return _isInDesignMode.Value;
            }
        }
    }
}
