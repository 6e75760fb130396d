/*
 * A grid cell with a row, a column, content, a family group number and a flag for the selected
 * subject.
 */
namespace Fenvalix.Common;

public class ParentChildDisplayModel
{
    public int Row { get; set; }
    public int Column { get; set; }
    public string Content { get; set; }
    public int FamilyGroupNumber { get; set; }
    public bool IsSelectedSubject { get; set; }
}
