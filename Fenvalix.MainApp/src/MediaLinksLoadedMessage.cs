/*
 * Delivers a ChangeTrackingCollection of media link view models for one editor context. The
 * read-only flag defaults to false.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using Fenvalix.DataService.Wrappers;

    public class MediaLinksLoadedMessage
    {
        public EEditorContext EditorContext { get; set; }
        public ChangeTrackingCollection<MediaLinkModelVM> MediaLinks { get; set; }

        public bool ReadOnlyMode { get; set; }
    }
}
