/*
 * Display models: ContentUsageModel holds the ID, record type and text columns of one usage row.
 * DetailSummaryModel forms a tree of field name and content pairs through Children, which stays
 * null unless it is assigned.
 */
using System.Collections.Generic;
using System.Collections;

namespace Fenvalix.Common {
    public class ContentUsageModel {
        public long ID { get; set; }
        public EUsageTableType RecType { get; set; }
        public string UserLabel { get; set; }
        public string Type { get; set; }
        public string Year { get; set; }
        public string Desc { get; set; }
    }

    public class DetailSummaryModel {
        public string FieldName { get; set; }
        public string Content { get; set; }
        public IEnumerable<DetailSummaryModel> Children { get; set; }
    }
}
