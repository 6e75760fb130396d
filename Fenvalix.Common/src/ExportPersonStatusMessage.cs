
/*
 * Pairs a subject ID with a flag saying whether it is active.
 */
namespace Fenvalix.Common
{
    public class ExportPersonStatusMessage
    {
        public long SubjectID { get; set; }
        public bool IsActive { get; set; }
    }
}
