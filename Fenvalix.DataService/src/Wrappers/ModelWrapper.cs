/*
 * A derived wrapper's properties can call GetValue and SetValue without a name, and reflection
 * then finds the model property named after the calling member. SetValue keeps the first prior
 * value through UpdateOriginalValue, writes the model, reruns Validate and raises notifications
 * for the property and its "IsChanged" companion. Children joined through RegisterComplex or
 * RegisterCollection go into one shared list that IsChanged, IsValid, AcceptChanges and
 * RejectChanges all consult, and their IsChanged and IsValid notifications are re-raised here. The
 * constructor runs both initialization hooks before the first Validate, so overrides register
 * children there.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// Editable wrapper over a model object. Each wrapped property reads and writes the model
    /// property of the same name; the value from before the first change is kept until
    /// AcceptChanges or RejectChanges. Registered complex properties and collections count toward
    /// IsChanged and IsValid.
    /// </summary>
    public class ModelWrapper<T> : NotifyDataErrorInfoBase, IValidatableTrackingObject, IValidatableObject
    {
        /// <summary>
        /// Keyed by model property name, and holds an entry only while the property differs from
        /// its kept value, so its count alone marks this wrapper's own changes.
        /// </summary>
        private readonly Dictionary<string, object> _originalValues;
        /// <summary>
        /// Filled through RegisterTrackingObject, which skips duplicates.
        /// </summary>
        private readonly List<IValidatableTrackingObject> _trackingObjects;

        public ModelWrapper(T model)
        {
            // Every reflection lookup starts from Model.GetType(), so a null model is refused here
            // instead of failing on first property access.
            if (model == null)
            {
                throw new ArgumentNullException("model");
            }
            Model = model;
            _originalValues = new Dictionary<string, object>();
            _trackingObjects = new List<IValidatableTrackingObject>();
            // These hooks and the first Validate run before any derived constructor body, so
            // fields set in that body still hold their defaults here.
            InitializeComplexProperties(model);
            InitializeCollectionProperties(model);
            Validate();
        }

        public T Model { get; private set; }

        protected virtual void InitializeComplexProperties(T model)
        {
        }

        protected virtual void InitializeCollectionProperties(T model)
        {
        }

        public bool IsChanged
        {
            // With no registered children Any is false, and only pending originals count.
            get { return _originalValues.Count > 0 || _trackingObjects.Any(t => t.IsChanged); }
        }

        public bool IsValid
        {
            // With no registered children All returns true, so validity then rests on this
            // wrapper's own errors.
            get { return !HasErrors && _trackingObjects.All(t => t.IsValid); }
        }

        public void AcceptChanges()
        {
            _originalValues.Clear();
            foreach (var trackingObject in _trackingObjects)
            {
                trackingObject.AcceptChanges();
            }
            // An empty name is the INotifyPropertyChanged signal that every property changed,
            // which refreshes all XIsChanged and XOriginalValue bindings at once.
            RaisePropertyChanged("");
        }

        public void RejectChanges()
        {
            foreach (var originalValue in _originalValues)
            {
                // Writes the model directly, bypassing SetValue, so no per-property events or
                // validation fire per entry; Validate and the blanket notification below cover
                // them.
                GetModelProperty(originalValue.Key).SetValue(Model, originalValue.Value);
            }
            // Cleared only after the loop, because changing the dictionary while enumerating it
            // throws.
            _originalValues.Clear();
            foreach (var trackingObject in _trackingObjects)
            {
                trackingObject.RejectChanges();
            }
            Validate();
            RaisePropertyChanged("");
        }

        protected TValue GetValue<TValue>([CallerMemberName] string propertyName = null)
        {
            // The cast must match the runtime type of the model property's value, or it throws.
            return (TValue)GetModelProperty(propertyName).GetValue(Model);
        }

        /// <summary>
        /// Called without a name from a member "XOriginalValue", it answers for property X.
        /// </summary>
        protected TValue GetOriginalValue<TValue>([CallerMemberName] string propertyName = null)
        {
            // "NameOriginalValue" becomes "Name"; a bare "OriginalValue" stays as it is, because
            // the length check needs characters before the suffix.
            propertyName = TrimSuffix(propertyName, "OriginalValue");
            // With no kept entry the property is unchanged, so its current value is its original.
            return _originalValues.ContainsKey(propertyName)
                ? (TValue)_originalValues[propertyName]
                : GetValue<TValue>(propertyName);
        }

        /// <summary>
        /// Called without a name from a member "XIsChanged", it answers for property X.
        /// </summary>
        protected bool GetIsChanged([CallerMemberName] string propertyName = null)
        {
            propertyName = TrimSuffix(propertyName, "IsChanged");
            return _originalValues.ContainsKey(propertyName);
        }

        private static string TrimSuffix(string propertyName, string suffix)
        {
            // Ordinal matching keeps culture out of the suffix test.
            return propertyName.Length > suffix.Length && propertyName.EndsWith(suffix, StringComparison.Ordinal)
                ? propertyName.Substring(0, propertyName.Length - suffix.Length)
                : propertyName;
        }

        protected void SetValue<TValue>(TValue newValue, [CallerMemberName] string propertyName = null)
        {
            var propertyInfo = GetModelProperty(propertyName);
            var currentValue = propertyInfo.GetValue(Model);
            // Static Equals compares boxed values by value and treats two nulls as equal, so a
            // write of the same value raises nothing.
            if (!Equals(currentValue, newValue))
            {
                // Runs before the model is written, so currentValue is still the value to keep.
                UpdateOriginalValue(currentValue, newValue, propertyName);
                propertyInfo.SetValue(Model, newValue);
                Validate();
                RaisePropertyChanged(propertyName);
                // Setting Name raises "Name" and then "NameIsChanged".
                RaisePropertyChanged(propertyName + "IsChanged");
            }
        }

        /// <summary>
        /// Runs the data annotation rules of the wrapper's properties and its own Validate rules,
        /// and files each message under the properties it names.
        /// </summary>
        public virtual void Validate()
        {
            // Old messages go first, so a property that now passes loses its errors.
            ClearErrors();

            var results = new List<ValidationResult>();
            var context = new ValidationContext(this);
            // With true, every attribute is checked, and the overridable Validate below runs only
            // when all attribute checks pass.
            Validator.TryValidateObject(this, context, results, true);

            if (results.Any())
            {
                // A result that names no member is filed under no property.
                var propertyNames = results.SelectMany(r => r.MemberNames).Distinct().ToList();
                foreach (var propertyName in propertyNames)
                {
                    // A result naming two properties is filed under both, with duplicate messages
                    // removed per property.
                    Errors[propertyName] = results
                        .Where(r => r.MemberNames.Contains(propertyName))
                        .Select(r => r.ErrorMessage)
                        .Distinct()
                        .ToList();
                    OnErrorsChanged(propertyName);
                }
            }
            // Raised even with no errors, so bindings refresh after errors clear.
            RaisePropertyChanged(nameof(IsValid));
        }

        public virtual IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            // The default adds no rules; overrides should give member names so results get filed.
            yield break;
        }

        protected void RegisterCollection<TWrapper, TModel>(ChangeTrackingCollection<TWrapper> wrapperCollection, ICollection<TModel> modelCollection)
            where TWrapper : ModelWrapper<TModel>
        {
            // The model's list follows the wrapper collection, so added and removed items reach
            // the model that is saved.
            wrapperCollection.CollectionChanged += (s, e) =>
            {
                // The whole model list is rebuilt on each change, so its order always matches the
                // wrapper collection.
                modelCollection.Clear();
                foreach (var wrapper in wrapperCollection)
                {
                    modelCollection.Add(wrapper.Model);
                }
                // Rules that read the collection then see its new contents.
                Validate();
            };
            RegisterTrackingObject(wrapperCollection);
        }

        protected void RegisterComplex<TModel>(ModelWrapper<TModel> wrapper)
        {
            RegisterTrackingObject(wrapper);
        }

        private void RegisterTrackingObject(IValidatableTrackingObject trackingObject)
        {
            // Without this check a child added twice would get a second handler and every event
            // would be forwarded twice.
            if (!_trackingObjects.Contains(trackingObject))
            {
                _trackingObjects.Add(trackingObject);
                trackingObject.PropertyChanged += TrackingObjectPropertyChanged;
            }
        }

        private void TrackingObjectPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only a child's IsChanged and IsValid are passed up, since they feed this wrapper's
            // own values.
            if (e.PropertyName == nameof(IsChanged))
            {
                RaisePropertyChanged(nameof(IsChanged));
            }
            else if (e.PropertyName == nameof(IsValid))
            {
                RaisePropertyChanged(nameof(IsValid));
            }
        }

        /// <summary>
        /// Keeps the value from before the first change; setting the value back to it removes the
        /// entry again.
        /// </summary>
        private void UpdateOriginalValue(object currentValue, object newValue, string propertyName)
        {
            // Name "A" set to "B" keeps "A"; then "C" keeps "A" still; then back to "A" removes
            // the entry.
            if (!_originalValues.ContainsKey(propertyName))
            {
                _originalValues.Add(propertyName, currentValue);
                RaisePropertyChanged(nameof(IsChanged));
            }
            else if (Equals(_originalValues[propertyName], newValue))
            {
                _originalValues.Remove(propertyName);
                RaisePropertyChanged(nameof(IsChanged));
            }
        }

        private PropertyInfo GetModelProperty(string propertyName)
        {
            // The most derived declaration wins where a model type hides a base property.
            var type = Model.GetType();
            // GetProperties also returns hidden base properties, so one name can match twice; the
            // property declared on the runtime type sorts first.
            var propertyInfo = type.GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Where(p => p.Name == propertyName)
                .OrderBy(p => p.DeclaringType == type ? 0 : 1)
                .FirstOrDefault();
            if (propertyInfo == null)
            {
                // Thrown when a calling member, or its name with the suffix trimmed, has no public
                // model property.
                throw new ArgumentException(string.Format("{0} has no property {1}", type.Name, propertyName), "propertyName");
            }
            return propertyInfo;
        }
    }
}
