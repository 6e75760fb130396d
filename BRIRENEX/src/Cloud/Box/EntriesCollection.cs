/*
 * Models a paged JSON listing: limit, offset and total count describe the page, order gives the
 * sort keys, and the entries are of type T, which FileMetaDataBase sets to List<MetaDataBase>. The
 * counts are nullable, so absent keys stay null.
 */
using System;
using System.Collections.Generic;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, System.Runtime.Serialization.DataContract]
    public sealed class EntriesCollection<T> : BoxItembase
    {
        [System.Runtime.Serialization.DataMember(Name = "limit")]
        public long? Limit { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "offset")]
        public long? Offset { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "total_count")]
        public long? TotalCount { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "entries")]
        public T Entries { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "order")]
        public List<OrderType> Order { get; set; }
    }
}
