/*
 * A bindable gallery item with an image, caption, size and thumbnail dimensions, a linked record,
 * tooltip strings and plain display fields. Setters routed through ModelBase.SetValue raise a
 * change only when the value actually changes. The plain auto-properties raise nothing, so they
 * must be filled before the item is bound.
 */
using System.Windows;
using System.Windows.Media;

namespace Fenvalix.Common;

public class GalleryItemModel : ModelBase
{
    public string Caption
    {
        get { return _caption; }
        set { SetValue(ref _caption, value, "Caption"); }
    }

    public string Description
    {
        get { return _description; }
        set { SetValue(ref _description, value, "Description"); }
    }

    public ImageSource Source
    {
        get { return _source; }
        set { SetValue(ref _source, value, "Source"); }
    }

    /// <summary>
    /// Stored as a WPF Size, so it compares by width and height when SetValue decides whether the
    /// value changed.
    /// </summary>
    public Size ViewSize 
    { 
        get => _viewSize; 
        set => SetValue(ref _viewSize, value, "ViewSize"); 
    }

    public string FilePath
    {
        get { return _filePath; }
        set { SetValue(ref _filePath, value, "FilePath"); }
    }

    public string GroupName
    {
        get { return _groupName; }
        set { SetValue(ref _groupName, value, "GroupName"); }
    }

    public double ThumbHeight
    {
        get { return _thumbHeight; }
        set { SetValue(ref _thumbHeight, value, "ThumbHeight"); }
    }

    public double ThumbWidth
    {
        get { return _thumbWidth; }
        set { SetValue(ref _thumbWidth, value, "ThumbWidth"); }
    }
    
    public long RecordID
    {
        get => _recordID;
        set { SetValue(ref _recordID, value, "RecordID"); }
    }
    /// <summary>
    /// Holds the type of the linked record next to RecordID; nothing here checks that the two
    /// agree.
    /// </summary>
    public EDataRecordTypes RecLinkType
    {
        get { return _recLinkType; }
        set { SetValue(ref _recLinkType, value, "RecLinkType"); }
    }

    //  from tooltip fields
    public string MainHintStr { get; set; } = string.Empty;
    /// <summary>
    /// These auto-properties carry no change notice, so editing them after binding leaves the view
    /// stale.
    /// </summary>
    public string PlaceSummary { get; set; } = string.Empty;
    public string DateStr { get; set; } = string.Empty;
    public string Subject {  get; set; } = string.Empty;
    public string MainEvent { get; set; } = string.Empty;
    public string SubEvent {  get; set; } = string.Empty;
    public string MediaTitle { get; set; } = string.Empty;
    public string MediaDesc { get; set; } = string.Empty;
    public string AltID { get; set; } = string.Empty;
    public string SourceLabel { get; set; } = string.Empty;
    public string ReposName { get; set; } = string.Empty;
    /// <summary>
    /// These IDs are plain longs, so they default to 0 when not set.
    /// </summary>
    public long SourceID { get; set; }
    public long ReposID {  get; set; }

    /// <summary>
    /// The six tooltip lines start as empty strings and notify only when their text changes.
    /// </summary>
    public string ToolTip1
    {
        get => _toolTip1;
        set { SetValue(ref _toolTip1, value, "ToolTip1"); }
    }
    public string ToolTip2
    {
        get => _toolTip2;
        set { SetValue(ref _toolTip2, value, "ToolTip2"); }
    }
    public string ToolTip3
    {
        get => _toolTip3;
        set { SetValue(ref _toolTip3, value, "ToolTip3"); }
    }
    public string ToolTip4
    {
        get => _toolTip4;
        set { SetValue(ref _toolTip4, value, "ToolTip4"); }
    }
    public string ToolTip5
    {
        get => _toolTip5;
        set { SetValue(ref _toolTip5, value, "ToolTip5"); }
    }
    public string ToolTip6
    {
        get => _toolTip6;
        set { SetValue(ref _toolTip6, value, "ToolTip6"); }
    }

    public GalleryItemModel() {
        // The value starts at NaN by NaN instead of the default 0 by 0, and because NaN differs
        // from 0, SetValue raises ViewSize during construction.
        ViewSize = new Size(double.NaN, double.NaN);
    }

    string _caption;
    string _description;
    string _toolTip1 = string.Empty;
    string _toolTip2 = string.Empty;
    string _toolTip3 = string.Empty;
    string _toolTip4 = string.Empty;
    string _toolTip5 = string.Empty;
    string _toolTip6 = string.Empty;
    ImageSource _source;
    Size _viewSize;
    string _filePath;
    string _groupName;
    double _thumbHeight;
    double _thumbWidth;
    long _recordID;
    EDataRecordTypes _recLinkType;
}
