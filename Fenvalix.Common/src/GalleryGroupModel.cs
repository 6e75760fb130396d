/*
 * A named gallery group that owns a collection of media items.
 */
using DevExpress.Mvvm;
using System.Collections.ObjectModel;

namespace Fenvalix.Common;

public class GalleryGroupModel : ViewModelBase
{
    public string GroupName
    {
        get { return _groupName; }
        // Raises a change notice on each assignment, even when the name is the same.
        set { _groupName = value; RaisePropertiesChanged("GroupName"); }
    }

    /// <summary>
    /// There is no setter, so the collection made in the constructor is the only one; callers
    /// change its contents and never replace it.
    /// </summary>
    public ObservableCollection<GalleryItemModel> MediaItems
    {
        get { return _mediaItems; }
    }

    public GalleryGroupModel()
    {
        _mediaItems = new ObservableCollection<GalleryItemModel>();
    }

    string _groupName;
    ObservableCollection<GalleryItemModel> _mediaItems;
}
