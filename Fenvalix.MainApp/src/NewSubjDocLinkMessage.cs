/*
 * Describes a subject link with new-link and copy-mode flags, an optional subject ID and a subject
 * type. It also holds ItemNumber and TotalCount counters.
 */
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public class NewSubjDocLinkMessage
    {
        public bool NewLink { get; set; }
        public long? SubjectID { get; set; }
        public bool CopyMode { get; set; }

        public int TotalCount { get; set; }
        public int ItemNumber { get; set; }

        public ESubjectType SubjectType { get; set; }
    }
}
