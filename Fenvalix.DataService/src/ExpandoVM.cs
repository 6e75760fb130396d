/*
 * Exposes the fields of a dictionary as dynamic members backed by an ExpandoObject and tracks
 * edits to them. Writes through TrySetMember or the indexer pass through UpdateOriginalValue
 * before the value is stored, which keeps the first pre-edit value of each field. IsChanged,
 * GetIsChanged, GetOriginalValue and RejectChanges read that map. A second map holds UserEditMode
 * at each tracked write, and UserLastChange reads it. The explicit typed properties live outside
 * the model, so they are neither tracked nor announced.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Dynamic;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.DataService;

/// <summary>
/// ViewModel for a dynamic ExpandoObject
/// </summary>
public class ExpandoVM : DynamicObject, IValidatableTrackingObject
{
    public event PropertyChangedEventHandler PropertyChanged;
    public void RaisePropertyChanged(string propertyName)
    {
        if (PropertyChanged != null)
        {
            PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    // Provides a way to track changes by positioning the original values
    private Dictionary<string, object> _trackedOriginalValues;

    // Tracks the participants in the last change to a property to support user-to-user collision checks.
    private Dictionary<string, bool> _userLastChangeOwner;

    /// <summary>
    /// Always used as a dictionary; its key set is fixed at construction, because neither setter
    /// adds keys.
    /// </summary>
    public object Model { get; private set; }

    /// <summary>
    /// Index of a linked person row for People Family Links table
    /// </summary>
    public long LinkedIndex { get; set; }

    public bool NameLocked { get; set; }

    /// <summary>
    /// Normal behaviour is to sync the Sex to gender via titles. Must be explicitly ulocked for editing
    /// </summary>
    public bool SexLocked { get; set; }

    //Explicit properties
    public string Surname { get; set; }
    public string GivenName { get; set; }
    public string Title { get; set; }
    public string Suffix { get; set; }
    public string Sex { get; set; }
    public string NameMash { get; set; } = string.Empty;
    public long? SubjectID { get; set; }
    public int SubjectType { get; set; }

    public bool CopyFlag { get; set; }

    //--0=unrelated, -1=is a parent, 1=is a child
    public int ParentChild { get; set; }

    public bool UserEditMode { get; set; }

    public ExpandoVM(IDictionary<string, object> data)
    {
        // Use the ExpandoObject as the internal Model
        Model = new ExpandoObject();
        _trackedOriginalValues = new Dictionary<string, object>();
        _userLastChangeOwner = new Dictionary<string, bool>();

        NameLocked = true;
        SexLocked = true;
        UserEditMode = true;
        CopyFlag = false;
        ParentChild = 0;

        // Keys are copied as given; null data leaves the model empty, so every later dynamic write
        // returns false.
        var model = Model as IDictionary<string, object>;
        if (data != null)
        {
            foreach (var fieldName in data)
            {
                model.Add(fieldName.Key, fieldName.Value);
            }
        }
    }

    #region DynamicObject overrides
    public override bool TryGetMember(GetMemberBinder binder, out object result)
    {
        result = null;

        var model = Model as IDictionary<string, object>;

        // An unknown name reports failure instead of yielding null.
        if (model.Keys.Contains(binder.Name))
        {
            result = model[binder.Name];
            return true;
        }
        result = null;
        return false;
    }

    public override bool TrySetMember(SetMemberBinder binder, object value)
    {
        var model = Model as IDictionary<string, object>;
        if (model.Keys.Contains(binder.Name))
        {
            var currentValue = model[binder.Name];
            // Null written over a string field is stored as empty, so clearing a field that
            // already holds "" raises nothing and is not tracked.
            if (currentValue is string && value == null)
            {
                value = string.Empty;
            }
            // Static Equals handles null and compares boxed values by value: boxed 5 equals boxed
            // 5, but an int 5 and a long 5 differ and count as a change.
            if (!Equals(currentValue, value))
            {
                // Must run before the store, so that the value captured as the original is the one
                // being replaced.
                UpdateOriginalValue(currentValue, value, binder.Name);
                model[binder.Name] = value;
                RaisePropertyChanged(binder.Name);
            }
            // Known names report success even when the value is unchanged.
            return true;
        }
        return false;
    }
    #endregion

    public object this[string key]
    {
        get
        {
            var dict = Model as IDictionary<string, object>;
            // Throws for a key not in the model.
            return dict[key];
        }
        set
        {
            var dict = Model as IDictionary<string, object>;
            // Unlike TrySetMember, this setter ignores an unknown key silently and stores null as
            // it is.
            if (dict.Keys.Contains(key))
            {
                var currentValue = dict[key];
                if (!Equals(currentValue, value))
                {
                    UpdateOriginalValue(currentValue, value, key);
                    dict[key] = value;
                    RaisePropertyChanged(key);
                }
            }
        }
    }

    #region IChangeTrackable Members
    public bool IsChanged
    {
        get
        {
            return _trackedOriginalValues.Count > 0;
        }
    }
    #endregion

    #region IValidatableTrackingObject Members
    public bool IsValid
    {
        get
        {
            return true;
        }
    }
    #endregion


    #region IRevertibleChangeTracking Members
    public void AcceptChanges()
    {
        _trackedOriginalValues.Clear();
        // An empty property name tells listeners that every property may have changed.
        RaisePropertyChanged("");
    }

    public void RejectChanges()
    {
        foreach (var originalValue in _trackedOriginalValues)
        {
            var dict = Model as IDictionary<string, object>;
            // Writes straight to the model and bypasses UpdateOriginalValue, so restoring creates
            // no new tracking and raises no per-field events; the single event below covers them.
            dict[originalValue.Key] = originalValue.Value;
        }
        _trackedOriginalValues.Clear();
        _userLastChangeOwner.Clear();
        RaisePropertyChanged("");
    }
    #endregion


    public bool GetIsChanged(string propertyName)
    {
        return _trackedOriginalValues.ContainsKey(propertyName);
    }

    //--used for individual field rejection  
    public object GetOriginalValue(string propertyName)
    {
        if (GetIsChanged(propertyName))
        {
            return _trackedOriginalValues[propertyName];
        }
        // An unchanged field returns its current value, which is also its original; unknown names
        // throw.
        return (Model as IDictionary<string, object>)[propertyName];
    }

    //--checks for user-to-user collisions
    public bool? UserLastChange(string propertyName)
    {
        if (_userLastChangeOwner.ContainsKey(propertyName))
        {
            // Null means no tracked write yet; true or false is the UserEditMode that was in force
            // at the last tracked write.
            return _userLastChangeOwner[propertyName];
        }
        return null;
    }

    private void UpdateOriginalValue(object currentValue, object newValue, string propertyName)
    {
        // This field is never tracked, so changing it leaves IsChanged and the owner map
        // untouched.
        if (propertyName == "COPYSOURCE")
            return;

        // Trace with an original of "A": writing "B" stores "A" as the original, writing "C" keeps
        // "A", and writing "A" again matches the original and removes the entry, so IsChanged can
        // return to false.
        if (!_trackedOriginalValues.ContainsKey(propertyName))
        {
            _trackedOriginalValues.Add(propertyName, currentValue);
            RaisePropertyChanged("IsChanged");
        }
        else if (Equals(_trackedOriginalValues[propertyName], newValue))
        {
            _trackedOriginalValues.Remove(propertyName);
            _userLastChangeOwner.Remove(propertyName);
            RaisePropertyChanged("IsChanged");
        }

        //--update owner of most recent change
        if (!_userLastChangeOwner.ContainsKey(propertyName))
        {
            _userLastChangeOwner.Add(propertyName, UserEditMode);
        }
        else
        {
            _userLastChangeOwner[propertyName] = UserEditMode;
        }
    }  
}
