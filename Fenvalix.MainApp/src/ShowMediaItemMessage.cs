/*
 * Pairs a media owner type with the MediaLinkModelVM to show. The view model is null until
 * assigned.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using Fenvalix.DataService.Wrappers;

    public class ShowMediaItemMessage
    {
        public EMediaOwnerType OwnerType { get; set; }
        public MediaLinkModelVM MediaItemVM { get; set; }
    }

}
