/*
 * Describes one paged read of entities from a table, with its fields, filters and sort order, and
 * converts it to EntityQueryModel for the service. Table metadata is fetched from the service on
 * first use unless it is passed in.
 */
using System.Collections.Generic;
using System.Linq;
using BRIRENEX.Cloud.MyCloudData.MetaData;
using BRIRENEX.Cloud.MyCloudData.ServiceModel.Entities;

namespace BRIRENEX.Cloud.MyCloudData.Entities
{
    public class MyCloudDataEntityQuery
    {
        private MyCloudDataTableMetaData metaData;

        public int PageSize { get; set; }
        public int PageIndex { get; set; }

        public MyCloudDataEntityQuery(int tableId)
        {
            TableId = tableId;
        }

        public MyCloudDataEntityQuery(int tableId, MyCloudDataTableMetaData metaData)
        {
            TableId = tableId;
            MetaData = metaData;
        }

        public int TableId { get; private set; }

        /// <summary>
        /// Loaded from the service on the first read and kept; a null result is not cached, so the
        /// next read asks again.
        /// </summary>
        public MyCloudDataTableMetaData MetaData {
            get
            {
                return
                    metaData ?? (metaData = MyCloudDataContext.Service.GetTableMetaData(TableId));
            }
            private set { metaData = value; }
        }

        public List<string> Fields { get; set; }
        public IEnumerable<MyCloudDataEntityFilter> Filters { get; set; }
        public IEnumerable<MyCloudDataEntitySortDirection> Sorting { get; set; }

        /// <summary>
        /// Filters and sorts go through their own explicit conversions, and empty or missing lists
        /// become null. Fields is joined with commas, so Name and Age give "Name,Age". PageSize and
        /// PageIndex are copied as they were set, 0 by default.
        /// </summary>
        public static explicit operator EntityQueryModel(MyCloudDataEntityQuery source)
        {
            var filterModels = new List<EntityFilterModel>();
            if (source.Filters != null)
                filterModels.AddRange(source.Filters.Select(filter => (EntityFilterModel) filter));

            var sortModels = new List<EntitySortDirectionModel>();
            if (source.Sorting != null)
                sortModels.AddRange(source.Sorting.Select(sortOrderItem => (EntitySortDirectionModel) sortOrderItem));

            return new EntityQueryModel
                {
                    TableId = source.TableId,
                    PageSize = source.PageSize,
                    PageIndex = source.PageIndex,
                    Fields = source.Fields == null || !source.Fields.Any() ? null : string.Join(",", source.Fields),
                    Filters = filterModels.Any() ? filterModels : null,
                    Sorting = sortModels.Any() ? sortModels : null
                };
        }
    }
}
