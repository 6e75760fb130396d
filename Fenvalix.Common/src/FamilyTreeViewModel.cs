/*
 * A recursive display node with a name, a role, an external flag and its child nodes.
 */
using System.Collections.ObjectModel;

namespace Fenvalix.Common;

public class FamilyTreeViewModel
{
    public string Name { get; set; }
    public string Role { get; set; }
    public bool IsExternal { get; set; }
    /// <summary>
    /// Starts as an empty collection, so a leaf node has no children rather than null.
    /// </summary>
    public ObservableCollection<FamilyTreeViewModel> Children { get; set; } = new();
}
