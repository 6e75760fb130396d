using Newtonsoft.Json;
using System;

namespace Fenvalix.Common;

/// <summary>
/// A saved favorite. Only TemplateCode is written to JSON; NavModel is relinked at runtime.
/// </summary>
[Serializable]
public class FavNavItem
{
    public long TemplateCode { get; set; }

    // can't find conversion from NavTreeModel to string in JSON
    // use a simple type instead

    [JsonIgnore]
    public NavTreeModel NavModel { get; set; }

    public FavNavItem()
    {
        // -1 marks an item not yet bound to a navigation entry.
        TemplateCode = -1;
        NavModel = null;
    }
}
