/*
 * Carries one media link view model in mlmVM, which is null until assigned.
 */
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp
{
    public class MediaViewerChangeMessage
    {
        public MediaLinkModelVM mlmVM { get; set; }
    }
}
