/*
 * A tree node with an ID, a parent ID and display text.
 */
using DevExpress.Mvvm;

namespace Fenvalix.Common;

public class EventInfoRecTreeModel : BindableBase
{
    public long ID { get; set; }
    public long ParentID { get; set; }
    public string Text { get; set; }
}
