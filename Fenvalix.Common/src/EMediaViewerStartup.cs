/*
 * Viewer startup choices; the first three carry captions, while AllMaximized and the members after
 * it have none.
 */
namespace Fenvalix.Common
{
    public enum EMediaViewerStartup
    {
        [EnumLabel("Always start documents with internal viewer")]
        Internal,
        [EnumLabel("Always start documents with external viewer")]
        External,
        [EnumLabel("Display viewer as with last document")]
        AsLast,
        AllMaximized,
        AlwaysCloseOnEscape,
        MediaDisabled,
        PreConfigure
    }
}
