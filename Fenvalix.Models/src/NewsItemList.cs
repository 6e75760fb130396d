/*
 * Serves as the JSON root wrapping a list of news items.
 */
namespace Fenvalix.Models
{
    using System.Collections.Generic;
    using Newtonsoft.Json;

    [JsonObject(MemberSerialization.OptOut)]
    public class NewsItemList
    {
        public List<NewsItemModel> Items { get; set; }
    }
}
