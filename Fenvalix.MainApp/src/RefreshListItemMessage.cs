/*
 * An internal carrier of a non-nullable template group code and an optional template code.
 */
namespace Fenvalix.MainApp
{
    class RefreshListItemMessage
    {
        public long TemplateGroupCode { get; set; }
        public long? TemplateCode { get; set; }
    }
}
