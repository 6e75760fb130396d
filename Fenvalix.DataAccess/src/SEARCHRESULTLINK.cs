/*
 * Link row that ties a task, by TASKID, to a document; DocumentID is mixed case, unlike the
 * upper-case DOCUMENTID in the other classes.
 */
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataAccess
{
    public class SEARCHRESULTLINK
    {
        [Key]
        public long? SEARCHRESULTID { get; set; }

        public long? DocumentID { get; set; }

        public long? TASKID { get; set; }
    }
}
