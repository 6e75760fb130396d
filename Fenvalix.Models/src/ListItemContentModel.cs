/*
 * Represents one entry of a content or lookup list, with its text, owning parent and table kinds,
 * info type, subject type, flags, usage count and reporting fields.
 */
namespace Fenvalix.Models
{
    using Fenvalix.Common;

    public class ListItemContentModel
    {
        public long LookupID { get; set; }

        public string Text { get; set; }

        public long ParentID { get; set; }

        public EUsageTableType ParentType { get; set; }

        public EContentListTable TableType { get; set; }

        public long InfoTypeCode { get; set; }

        public string InfoTypeLabel { get; set; }

        public ESubjectType SubjectType { get; set; }

        public bool IsLookupTableType { get; set; }

        public bool IsReadOnly { get; set; }

        /// <summary>
        /// UseCount is nullable, so "not counted" and a count of 0 stay distinct.
        /// </summary>
        public long? UseCount { get; set; }

        public long ReportingPriority { get; set; }

        /// <summary>
        /// This starts empty rather than null, so display code can use it without a check.
        /// </summary>
        public string ReportingLabel { get; set; } = string.Empty;
    }
}
