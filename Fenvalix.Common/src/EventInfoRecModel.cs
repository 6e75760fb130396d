/*
 * Links one event ID to one info record ID, both set through the constructor.
 */
using DevExpress.Mvvm;

namespace Fenvalix.Common;

public class EventInfoRecModel : BindableBase
{
    public EventInfoRecModel(long EventID, long InfoRecID)
    {
        // The parameters share the property names, so this. is what makes these assign the
        // properties.
        this.EventID = EventID;
        this.InfoRecID = InfoRecID;
    }
    public long EventID { get; set; }
    public long InfoRecID { get; set; }
}
