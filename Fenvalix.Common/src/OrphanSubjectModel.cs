/*
 * Subject id, name and category; ToString returns Name so list controls display it.
 */
namespace Fenvalix.Common
{
    public class OrphanSubjectModel
    {
        public long SubjectId { get; set; }
        public string Name { get; set; }
        public string Category { get; set; }
        public override string ToString()
        {
            return this.Name;
        }
    }
 }
