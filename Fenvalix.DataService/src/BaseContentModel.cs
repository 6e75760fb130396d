/*
 * Wraps a dynamic record with regex-based checks per key, and gives single-value editor models an
 * abstract base that reports errors through INotifyDataErrorInfo. ValidatingExpandoVM rechecks a
 * key listed in Validations whenever that member is set. A full Validate pass also applies a group
 * rule that needs at least one of several keys to hold a value. BaseContentModel sends every Data
 * assignment through ChangeProcessing and then Validate, and keeps the first value as
 * OriginalData. Both classes store errors in a dictionary keyed by property name and raise
 * ErrorsChanged for each key they remove or add.
 */
using Fenvalix.Common;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Dynamic;
using System.Linq;
using System.Text.RegularExpressions;

namespace Fenvalix.DataService
{
    public class ValidatingExpandoVM : ExpandoVM, INotifyDataErrorInfo, IValidatableObject, IValidityReportingObject
    {
        private bool _hasErrors = false;
        /// <summary>
        /// Maps a model key to its messages. A key is present only while at least one message is
        /// recorded for it.
        /// </summary>
        public readonly Dictionary<string, List<string>> Errors;

        public bool HasErrors
        {
            get
            {
                return _hasErrors;
            }
            set
            {
                _hasErrors = value;
                RaisePropertyChanged("HasErrors");
            }
        }

        public event EventHandler<DataErrorsChangedEventArgs> ErrorsChanged;
        /// <summary>
        /// Maps a model key to a regex pattern, which may be followed by %T% and a custom error
        /// message.
        /// </summary>
        public IDictionary<string, string> Validations { get; set; }
        /// <summary>
        /// Maps each group key to the message placed on it when none of the group holds a value.
        /// Only the full Validate reads this, and only when ApplyGroupRequired is true.
        /// </summary>
        public IDictionary<string, string> GroupRequireds { get; set; }
        public bool ApplyGroupRequired { get; set; }
        public bool Initializing { get; set; }

        public ValidatingExpandoVM(IDictionary<string, object> data)
            : base(data)
        {
            Initializing = true;
            GroupRequireds = new Dictionary<string, string>();
            ApplyGroupRequired = false;
            Validations = new Dictionary<string, string>();
            Errors = new Dictionary<string, List<string>>();
            // Validations and GroupRequireds are still empty here, so this pass finds nothing to
            // check. Results appear only after they are filled and Validate runs again.
            Validate();
        }

        public IEnumerable GetErrors(string propertyName)
        {
            if (propertyName == null ||
                !Errors.ContainsKey(propertyName))
                return Enumerable.Empty<string>();
            return Errors[propertyName];
        }

        protected virtual void OnErrorsChanged(string propertyName)
        {
            // HasErrors is true only while some key still holds a message. Removing the last
            // failing key drops it to false before the event fires.
            HasErrors = Errors.SelectMany(f => f.Value).Any();
            if (ErrorsChanged != null) ErrorsChanged(this, new DataErrorsChangedEventArgs(propertyName));
        }

        protected void ClearErrors()
        {
            // Keys are copied first, because removing entries while enumerating Keys would throw.
            foreach (string key in Errors.Keys.ToList())
            {
                Errors.Remove(key);
                OnErrorsChanged(key);
            }
        }

        public bool IsValid
        {
            get { return !HasErrors; }
        }

        /// <summary>
        /// A key is rechecked only if the base store succeeds and the key is registered in
        /// Validations. Initializing is cleared after every attempt, successful or not, so only the
        /// very first assignment skips the messenger broadcast.
        /// </summary>
        public override bool TrySetMember(SetMemberBinder binder,
         object value)
        {
            bool b = base.TrySetMember(binder, value);

            if (b)
            {
                if (Validations.ContainsKey(binder.Name))
                {
                    Validate(binder.Name, Validations[binder.Name]);
                    RaisePropertyChanged("IsValid");
                    if (!Initializing)
                        DevExpress.Mvvm.MessengerExtensions.Send(DevExpress.Mvvm.Messenger.Default, "DOCUMENT DATA UPDATE");
                }
            }
            Initializing = false;
            return b;
        }

        public void AddRequiredToGroup(string key, string message)
        {
            // Keys that are absent from the model at call time are ignored. Adding a key that is
            // already in the group throws, because Dictionary.Add rejects duplicates.
            if ((Model as IDictionary<string, object>).Keys.Contains(key))
                GroupRequireds.Add(key, message);
        }

        /// <summary>
        /// Replaces the stored result for one key. For the rule ^\d+$%T%Digits only, the pattern is
        /// ^\d+$ and the message is Digits only. Without the marker, the message is Invalid Entry.
        /// </summary>
        protected void Validate(string key, string ValidationStr)
        {
            // The old entry is removed and announced first, so listeners see the key clear even if
            // it fails again below.
            if (Errors.ContainsKey(key))
            {
                Errors.Remove(key);
                OnErrorsChanged(key);
            }

            List<string> _Errors = new List<string>();
            if (Model != null &&
                !string.IsNullOrEmpty(ValidationStr))
            {
                string errorMessage = "Invalid Entry";
                int j = ValidationStr.IndexOf("%T%");
                if (j >= 0)
                {
                    errorMessage = ValidationStr.Substring(j, ValidationStr.Length - j).Remove(0, 3);
                    ValidationStr = ValidationStr.Substring(0, j);
                }

                Regex pattern = new Regex(ValidationStr);
                IDictionary<string, object> record = Model as IDictionary<string, object>;
                object valueString = null;
                if (record.Keys.Contains(key))
                {
                    valueString = record[key];
                }
                // A missing key or a null value counts as passing. Other values are matched
                // through ToString, so the number 42 is tested as the text 42.
                if (valueString != null)
                {
                    if (!pattern.IsMatch(valueString.ToString()))
                        _Errors.Add(errorMessage);
                }
            }
            if (_Errors.Any())
            {
                Errors.Add(key, _Errors);
                OnErrorsChanged(key);
            }
        }

        public void Validate()
        {
            ClearErrors();

            if (Model != null && Validations.Count > 0)
            {
                foreach (KeyValuePair<string, string> valPair in Validations)
                {
                    string k = valPair.Key;
                    string v = valPair.Value;
                    Validate(k, v);
                }
            }

            if (Model != null && ApplyGroupRequired && GroupRequireds.Count > 0)
            {
                IDictionary<string, object> thisModel = Model as IDictionary<string, object>;
                bool hasReqVal = false;
                foreach (KeyValuePair<string, string> reqPair in GroupRequireds)
                {
                    // A group member counts as filled when it is present and its value's string
                    // form is non-empty. One filled member satisfies the whole group.
                    if (thisModel.ContainsKey(reqPair.Key))
                        if ((thisModel[reqPair.Key] ?? "").ToString() != string.Empty)
                        {
                            hasReqVal = true;
                            break;
                        }
                }
                if (!hasReqVal)
                {
                    // When the whole group is empty, every group key gets its own message,
                    // replacing nothing. If a key also failed its regex above, the message is
                    // added to its existing list.
                    foreach (KeyValuePair<string, string> reqPair in GroupRequireds)
                    {
                        List<string> _Errors = new List<string>();
                        _Errors.Add(GroupRequireds[reqPair.Key]);
                        if (Errors.ContainsKey(reqPair.Key))
                            Errors[reqPair.Key].AddRange(_Errors);
                        else
                            Errors.Add(reqPair.Key, _Errors);
                        OnErrorsChanged(reqPair.Key);
                    }
                }
            }
            RaisePropertyChanged("IsValid");
        }

        /// <summary>
        /// Yields no results. Outcomes are exposed through the Errors dictionary and GetErrors.
        /// </summary>
        public IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            yield break;
        }
    }

    public abstract class BaseContentModel : FenvalixPanelViewModel, INotifyPropertyChanged, INotifyDataErrorInfo, IValidatableObject, IValidityReportingObject
    {
        private object _data;
        public readonly Dictionary<string, List<string>> Errors;

        public abstract void ChangeProcessing(object newdata);
        public abstract string GetValidationString();
        public abstract EInfoValueType GetValueType();

        public event EventHandler<DataErrorsChangedEventArgs> ErrorsChanged;
        /// <summary>
        /// Holds the first non-null value assigned while Initializing. IsChanged compares against
        /// it.
        /// </summary>
        public object OriginalData { get; set; }
        public bool CancelChange { get; set; }
        public bool Initializing { get; set; }

        public object Data
        {
            get
            {
                return _data;
            }
            // While Initializing, the first non-null value becomes OriginalData (if none is set
            // yet), runs through ChangeProcessing with Initializing still true, and then ends
            // initialization. A null value in that phase skips ChangeProcessing. After that, every
            // assignment, null included, runs ChangeProcessing. In all cases Validate and the Data
            // notification follow.
            set
            {
                _data = value;
                if (_data != null && Initializing)
                {
                    if (OriginalData == null)
                        OriginalData = _data;
                    ChangeProcessing(_data);
                    Initializing = false;
                }
                else if (!Initializing)
                {
                    ChangeProcessing(_data);
                }
                Validate();
                RaisePropertyChanged("Data");
            }
        }

        public BaseContentModel()
        {
            Initializing = true;
            Errors = new Dictionary<string, List<string>>();
        }

        public virtual bool IsChanged()
        {
            if (_data == null || OriginalData == null)
                return false;
            // Compares string forms, so 5 and the text 5 count as unchanged. A null on either side
            // reports no change.
            return string.Compare(_data.ToString(), OriginalData.ToString()) != 0;
        }

        public virtual void Cleanup()
        {
            // Only the current value is dropped. OriginalData and Initializing are left as they
            // are.
            _data = null;
        }

        public bool HasErrors
        {
            get { return Errors.Any(); }
        }

        public IEnumerable GetErrors(string propertyName)
        {
            if (propertyName == null ||
                !Errors.ContainsKey(propertyName))
                return Enumerable.Empty<string>();
            return Errors[propertyName];
        }

        protected virtual void OnErrorsChanged(string propertyName)
        {
            if (ErrorsChanged != null) ErrorsChanged(this, new DataErrorsChangedEventArgs(propertyName));
        }

        protected void ClearErrors()
        {
            foreach (string key in Errors.Keys.ToList())
            {
                Errors.Remove(key);
                OnErrorsChanged(key);
            }
        }

        public bool IsValid
        {
            get { return !HasErrors; }
        }

        public virtual void AddError(string errMsg)
        {
        }

        public virtual void Validate()
        {
        }

        public IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            yield break;
        }
    }
}
