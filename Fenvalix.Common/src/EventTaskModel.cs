/*
 * Extends the Gantt task with event, place, description, age, document and role fields for
 * display. Most added properties raise PropertyChanged by name on each set, even when the value is
 * unchanged, so a bound view refreshes after every assignment. DataContext and RecordLevel are
 * plain auto-properties, so changing them after binding notifies nothing.
 */
using DevExpress.Mvvm.Gantt;

namespace Fenvalix.Common;

public class EventTaskModel : GanttTask
{
    public string EventType
    {
        // _eventType starts as null, unlike the other string fields, which start empty, so
        // bindings see null here until a value is set.
        get => _eventType;
        set
        {
            _eventType = value;
            RaisePropertyChanged("EventType");
        }
    }
    public string EventDate
    {
        get => _eventDate;
        set
        {
            _eventDate = value;
            RaisePropertyChanged("EventDate");
        }
    }
    public string PlaceSummary
    {
        get => _placeSummary;
        set
        {
            _placeSummary = value;
            RaisePropertyChanged("PlaceSummary");
        }
    }
    public string Location
    {
        get => _location;
        set
        {
            _location = value;
            RaisePropertyChanged("Location");
        }
    }
    /// <summary>
    /// The backing field is _placeDetail, but the name raised is "PlaceDetails"; that name must
    /// match the property name for bindings to refresh.
    /// </summary>
    public string PlaceDetails
    {
        get => _placeDetail;
        set
        {
            _placeDetail = value;
            RaisePropertyChanged("PlaceDetails");
        }
    }
    public string Description
    {
        get => _description;
        set
        {
            _description = value;
            RaisePropertyChanged("Description");
        }
    }
    public string Age
    {
        get => _age;
        set
        {
            _age = value;
            RaisePropertyChanged("Age");
        }
    }
    // From MedSourceLink
    public long DocumentID
    {
        // The value comes from a long field, so an unset document reads as 0.
        get => _docID;
        set
        {
            _docID = value;
            RaisePropertyChanged("DocumentID");
        }
    }

    // From EventLink
    public string ActualName
    {
        get => _actualName;
        set
        {
            _actualName = value;
            RaisePropertyChanged("ActualName");
        }
    }
    public string TemplateTitle
    {
        get => _templateTitle;
        set
        {
            _templateTitle = value;
            RaisePropertyChanged("TemplateTitle");
        }
    }
    public string RoleDescription
    {
        get => _roleDescription;
        set
        {
            _roleDescription = value;
            RaisePropertyChanged("RoleDescription");
        }
    }

    /// <summary>
    /// Typed only as object and raises no change notice, so whatever is stored here is neither
    /// checked nor observed.
    /// </summary>
    public object DataContext { get; set; }

	public int RecordLevel { get; set; }

	private string _eventType;
	private string _eventDate = string.Empty;
	private string _placeSummary = string.Empty;
	private string _placeDetail = string.Empty;
	private string _description = string.Empty;
	private string _age = string.Empty;
	private long _docID;
	private string _actualName = string.Empty;
	private string _templateTitle = string.Empty;
	private string _roleDescription = string.Empty;
	private string _location = string.Empty;
}
