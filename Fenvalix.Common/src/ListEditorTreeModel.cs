/*
 * A list-editor tree node with an integer ID and parent ID, text, info and class type codes, and
 * the list table it belongs to.
 */
namespace Fenvalix.Common;

public class ListEditorTreeModel
{
    public int ID { get; set; }
    public int ParentID { get; set; }
    public string Text { get; set; }
    public long InfoTypeCode { get; set; }
    public long ClassTypeCode { get; set; }
    public EContentListTable ListTableType { get; set; }
}
