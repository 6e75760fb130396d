/*
 * Message type carrying a single subject wrapper, with no behaviour of its own.
 */
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.DataService
{
    public class SubjectChangeMessage
    {
        public SUBJECTVM Subject { get; set; }
    }
}
