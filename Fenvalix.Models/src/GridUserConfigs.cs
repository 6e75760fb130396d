/*
 * Serves as the JSON root that wraps every saved per-grid column configuration.
 */
namespace Fenvalix.Models
{
    using System.Collections.Generic;
    using Newtonsoft.Json;

    [JsonObject(MemberSerialization.OptOut)]
    public class GridUserConfigs
    {
        public List<GridColumns> GridColumns { get; set; }
    }
}
