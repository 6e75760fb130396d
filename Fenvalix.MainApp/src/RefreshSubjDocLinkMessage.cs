/*
 * Carries a resort flag, an optional subject ID to select and a template format type.
 */
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public class RefreshSubjDocLinkMessage
    {
        public bool ResortLinks { get; set; }
        public long? SelectSubjectID { get; set; }
        public ETemplateFormatType TemplateType { get; set; }
    }
}
