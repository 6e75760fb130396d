using System;
using System.Windows;
using System.Windows.Data;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Watches one dependency property on another object through a OneWay binding into Value, and
    /// raises ValueChanged when it changes.
    /// </summary>
    public class PropertyChangeNotifier : DependencyObject
    {


        //
        // Summary:
        //     Identifies the Value property.
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register("Value", typeof(object), typeof(PropertyChangeNotifier), new FrameworkPropertyMetadata((object)null, new PropertyChangedCallback(OnValuePropertyChanged)));

        /// <summary>
        /// Held weakly so this notifier does not itself keep the watched object reachable.
        /// </summary>
        private WeakReference _propertySource;

        private static void OnValuePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((PropertyChangeNotifier)d).OnValueChanged(e);
        }
        //
        // Summary:
        //     Occurs whenever the value of the monitored property has been changed.
        public event EventHandler ValueChanged;

        //
        // Summary:
        //     Gets or sets the value of the monitored property.
        public object Value
        {
            get
            {
                return GetValue(ValueProperty);
            }
            set
            {
                SetValue(ValueProperty, value);
            }
        }

        public DependencyObject PropertySource
        {
            get
            {
                // Returns null once the watched object has been collected.
                if (_propertySource == null || !_propertySource.IsAlive)
                {
                    return null;
                }
                return (DependencyObject)_propertySource.Target;
            }
        }

        //
        // Summary:
        //     Instantiates a new instance of the PropertyChangeNotifier class.
        //
        // Parameters:
        //   propertySource:
        //     The object containing the monitored property.
        //
        //   property:
        //     The monitored property.
        public PropertyChangeNotifier(DependencyObject propertySource, DependencyProperty property)
        {
            if (propertySource == null)
            {
                throw new ArgumentNullException("propertySource");
            }
            if (property == null)
            {
                throw new ArgumentNullException("property");
            }


            // The binding copies every change of the source property into Value, and Value's
            // callback then raises ValueChanged. Equal values raise nothing.
            _propertySource = new WeakReference(propertySource);
            Binding binding = new Binding();
            binding.Path = new PropertyPath(property);
            binding.Mode = BindingMode.OneWay;
            binding.Source = propertySource;
            BindingOperations.SetBinding(this, PropertyChangeNotifier.ValueProperty, binding);
        }

        //
        // Summary:
        //     Fires the ValueChanged event.
        //
        // Parameters:
        //   e:
        //     The data of the property change.
        protected virtual void OnValueChanged(DependencyPropertyChangedEventArgs e)
        {
            EventHandler valueChanged = ValueChanged;
            if (valueChanged != null)
            {
                // Only the event is raised. Handlers read Value or PropertySource for the new
                // state.
                valueChanged(this, EventArgs.Empty);
            }
        }

        //
        // Summary:
        //     Removes all event handlers of ValueChanged and clears the binding
        //     that was assigned to the Value property.
        public void Dispose()
        {
            // Handlers are removed before the binding is cleared. Clearing resets Value to null,
            // and that reset must not reach subscribers as a change.
            this.ValueChanged = null;
            BindingOperations.ClearBinding(this, PropertyChangeNotifier.ValueProperty);
        }
    }

}
