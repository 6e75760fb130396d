/*
 * Viewer actions, from showing and docking the viewer to busy and idle states.
 */
namespace Fenvalix.Common
{
    public enum EViewerActions
    {
        HideViewer,
        ShowViewer,
        FloatViewer,
        DockViewer,
        Deflate,
        MinimizeExternal,
        NoRecord,
        SetToCacheMediaMode,
        ViewerBusy,
        ViewerIdle
    }
}
