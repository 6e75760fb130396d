/*
 * A value with an integer ID and a flag marking the entry as a separator.
 */
namespace Fenvalix.Common;

public class IndexedStringItem
{
    public int ID { get; set; }
    public string Value { get; set; }
    public bool IsSeparator { get; set; }
}
