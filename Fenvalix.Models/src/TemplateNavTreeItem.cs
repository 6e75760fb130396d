namespace Fenvalix.Models;

using System.Collections.Generic;

/// <summary>
/// A node of the template navigation tree; a group node may hold subgroups and templates in
/// SubGroups.
/// </summary>
public class TemplateNavTreeItem
{
    public bool IsGroupItem { get; set; }       // true - template group, false - single template
    public string Caption { get; set; }
    public int Level { get; set; }
    public int SortOrder { get; set; }
    public string ImageFilename { get; set; }
    public long ItemID { get; set; }            // Either group code or template code
    public long ParentItemID { get; set; }      // Code of parent group
    /// <summary>
    /// Not created here, so SubGroups stays null until the caller assigns a list.
    /// </summary>
    public List<TemplateNavTreeItem> SubGroups { get; set; }
}
