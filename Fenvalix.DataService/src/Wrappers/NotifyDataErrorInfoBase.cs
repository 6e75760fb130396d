/*
 * Base view model that stores validation messages per property name and reports them through
 * INotifyDataErrorInfo. ErrorsChanged and a HasErrors change are raised together whenever errors
 * are cleared or a derived class signals a change.
 */
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Mvvm;


namespace Fenvalix.DataService.Wrappers
{
    public class NotifyDataErrorInfoBase : ViewModelBase, INotifyDataErrorInfo
    {
        /// <summary>
        /// Dictionary writes raise nothing, so code that changes this must call OnErrorsChanged for
        /// the property.
        /// </summary>
        public readonly Dictionary<string, List<string>> Errors;

        protected NotifyDataErrorInfoBase()
        {
            Errors = new System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<string>>();
        }

        public bool HasErrors
        {
            // A key with an empty list still counts as an error.
            get { return Errors.Any(); }
        }

        public event System.EventHandler<System.ComponentModel.DataErrorsChangedEventArgs> ErrorsChanged;

        public IEnumerable GetErrors(string propertyName)
        {
            if (propertyName == null || !Errors.ContainsKey(propertyName))
            {
                // A null name and a name without entries both give an empty sequence; otherwise
                // the stored list itself is returned.
                return Enumerable.Empty<string>();
            }

            var errors = Errors[propertyName];
            return errors;
        }

        protected virtual void OnErrorsChanged(string propertyName)
        {
            ErrorsChanged?.Invoke(this, new DataErrorsChangedEventArgs(propertyName));
            RaisePropertyChanged("HasErrors");
        }

        protected void ClearErrors()
        {
            // Keys are copied first because entries are removed inside the loop; each removed
            // property gets its own notification.
            foreach (string property in Errors.Keys.ToList())
            {
                Errors.Remove(property);
                OnErrorsChanged(property);
            }
        }
    }
}
