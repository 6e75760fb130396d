/*
 * Read-only page of entities returned by a query, together with its paging figures. The short
 * constructor treats the list as the whole result: TotalRecords is its count, and page size and
 * index are 0.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace BRIRENEX.Cloud.MyCloudData.Entities
{
    /// <summary>
    /// ReadOnlyCollection wraps the list it is given rather than copying it.
    /// </summary>
    public class MyCloudDataEntityQueryResult : ReadOnlyCollection<MyCloudDataEntity>
    {
        public int PageSize { get; private set; }
        public int PageIndex { get; private set; }
        public int TotalRecords { get; private set; }

        internal MyCloudDataEntityQueryResult(IList<MyCloudDataEntity> items) : base(items)
        {
            TotalRecords = items.Count;
            PageSize = 0;
            PageIndex = 0;
        }

        internal MyCloudDataEntityQueryResult(IList<MyCloudDataEntity> items, int pageSize, int pageIndex, int totalRecords) : base(items)
        {
            PageSize = pageSize;
            PageIndex = pageIndex;
            TotalRecords = totalRecords;
        }
    }
}
