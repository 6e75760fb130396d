/*
 * A recursive tree of media information in which each node has a class, a field name and value,
 * and child details.
 */
using System.Collections.ObjectModel;

namespace Fenvalix.Common;

public class MediaInfoModel
{
    public EMediaInfoClass MClass { get; set; }

    public ObservableCollection<MediaInfoModel> Details { get; set; }

    public string FieldName { get; set; }

    public string FieldData { get; set; }

    public MediaInfoModel()
    {
        // The constructor creates Details, so a leaf holds an empty collection rather than null.
        Details = new ObservableCollection<MediaInfoModel>();
    }
}
