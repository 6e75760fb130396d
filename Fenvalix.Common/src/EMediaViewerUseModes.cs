/*
 * Ways the media viewer is hosted; Standalone is 0.
 */
namespace Fenvalix.Common
{
    public enum EMediaViewerUseModes
    {
        Standalone,
        Internal,
        External,
        GalleryPopup,
        FloatWithDock,
        FloatWithoutDock
    }
}
