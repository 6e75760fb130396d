/*
 * Plain data holder for one document record: its ID, personal file ID, template code, description
 * and main event name.
 */
namespace Fenvalix.Common
{
    public class CDocument
    {
        public int ID { get; set; }

        public string PersonalFileID { get; set; }

        public long TemplateCode { get; set; }
       
        public string Description { get; set; }

        public string MainEventName { get; set; }

        public CDocument()
        {
        }
    }
}
