/*
 * Builds records that share one default shape. AddDefaultProperty fills an ExpandoObject of
 * default values, and GetStructure copies it. AddNewRecord merges those defaults into the supplied
 * data, wraps the result in a ValidatingExpandoVM and appends it to Records. Records raises a
 * change notification only when the whole collection is replaced.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Dynamic;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.DataService;

public class DynDataSet : INotifyPropertyChanged
{
    private DynChangeTrackingCollection<object> _Records;

    public event PropertyChangedEventHandler PropertyChanged;
    public void RaisePropertyChanged(string propertyName)
    {
        if (PropertyChanged != null)
        {
            PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    public DynChangeTrackingCollection<object> Records {
        get { return _Records; }
        set
        {
            _Records = value;
            RaisePropertyChanged("Records");
        }
    }

    /// <summary>
    /// Maps each field name to its default value; records take a copy when they are created, so
    /// defaults added later affect only records created afterwards.
    /// </summary>
    private readonly dynamic _DefaultRec;

    public DynDataSet()
    {
        _DefaultRec = new ExpandoObject();

        var dummyRec = new List<object>();
        _Records = new DynChangeTrackingCollection<object>(dummyRec);
    }

    public void AddDefaultProperty(string propertyName,object defaultValue)
    {
        // Repeating a name overwrites its default instead of throwing.
        var dp = _DefaultRec as IDictionary<string, object>;
        if (dp.ContainsKey(propertyName))
        {
            dp[propertyName] = defaultValue;
        }
        else 
        {
            dp.Add(propertyName, defaultValue);
        }
    }

    public Dictionary<string, object> GetStructure()
    {
        // Returns a new dictionary, so callers can edit it without altering the defaults.
        return new Dictionary<string, object>(_DefaultRec as IDictionary<string, object>);
    }

    public object AddNewRecord(IDictionary<string, object> data = null)
    {
        if (data == null)
        {
            data = GetStructure();
        }
        else
        {
            //Cleanup data to match the structure
            foreach (var key in _DefaultRec)
            {
                // Only missing keys are filled in, and they are added to the caller's own
                // dictionary: defaults {Name:"", Age:0} with data {Name:"Ann", X:1} give
                // {Name:"Ann", X:1, Age:0}.
                if (!data.ContainsKey(key.Key))
                {
                    data.Add(key.Key,key.Value);
                }
            }
        }

        dynamic newRec = new ValidatingExpandoVM(data);
        _Records.Add(newRec);

        return newRec;
    }
}
