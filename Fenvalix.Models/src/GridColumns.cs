/*
 * Holds the saved column set for one grid, identified by config map, screen type, target type,
 * list type and page.
 */
namespace Fenvalix.Models
{
    using System.Collections.Generic;
    using Fenvalix.Common;
    using Newtonsoft.Json;

    [JsonObject(MemberSerialization.OptOut)]
    public class GridColumns
    {
        public long ConfigMapID { get; set; }

        public EClzScreenTypes ScreenType { get; set; }

        public long TargetType { get; set; }

        public EListControlTypes ListType { get; set; }

        public int Page { get; set; }

        /// <summary>
        /// No constructor creates this list, so a deserialized or new instance may carry null here.
        /// </summary>
        public List<GridColumnModel> ColumnModelSet { get; set; }
    }
}
