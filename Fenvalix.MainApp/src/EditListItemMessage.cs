/*
 * Carries a nullable template code and ID plus an IsNewItem flag. Both longs start null.
 */
namespace Fenvalix.MainApp
{
    public class EditListItemMessage
    {
        public long? TemplateCode { get; set; }
        public long? ID { get; set; }
        public bool IsNewItem { get; set; }
    }
}
