/*
 * Caches table metadata process-wide, keyed by table id, and fetches it from the service the first
 * time each table is requested. Invalidate drops an entry so that the next GetMetaData call
 * refetches it. The dictionary is created lazily by the CachedMetaData getter.
 */
using System.Collections.Generic;

namespace BRIRENEX.Cloud.MyCloudData.MetaData.MetaDataCache
{
    internal static class MetaDataCache
    {
        static Dictionary<int, MyCloudDataTableMetaData> cachedMetaData = null;

        public static Dictionary<int, MyCloudDataTableMetaData> CachedMetaData
        {
            get { return cachedMetaData ?? (cachedMetaData = new Dictionary<int, MyCloudDataTableMetaData>()); }
        }

        internal static MyCloudDataTableMetaData GetMetaData(int tableId)
        {
            MyCloudDataTableMetaData tableMetaData;
            if (CachedMetaData.TryGetValue(tableId, out tableMetaData))
            {
                return tableMetaData;
            }

            // Whatever the service returns, including null, is cached and returned unchanged by
            // later calls until that table is invalidated.
            tableMetaData = MyCloudDataContext.Service.GetTableMetaData(tableId);
            CachedMetaData.Add(tableId, tableMetaData);
            return tableMetaData;
        }

        /// <summary>
        /// Invalidating a table id that is not cached does nothing.
        /// </summary>
        internal static void Invalidate(int tableId)
        {
            if (CachedMetaData.ContainsKey(tableId))
            {
                CachedMetaData.Remove(tableId);
            }
        }
    }
}
