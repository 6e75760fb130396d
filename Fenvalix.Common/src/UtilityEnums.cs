/*
 * Defines small enums for mouse modes, message box default buttons and button sets, and icon
 * sizes. Some members have explicit numbers and some rely on declaration order.
 */
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Common
{
    /// <summary>
    /// None is member 0, so a default value means no mouse handling mode.
    /// </summary>
    public enum MouseHandlingMode
    {
        None,
        DraggingRectangles,
        Panning,
        Zooming,
        DragZooming,
    }
    /// <summary>
    /// Values are explicit, so reordering members keeps each number unchanged.
    /// </summary>
    public enum MessageBoxButtonDefault
    {
        OK = 0,
        Cancel = 1,
        Yes = 2,
        No = 3,
        Abort = 4,
        Retry = 5,
        Ignore = 6,
        Button1 = 7,
        Button2 = 8,
        Button3 = 9,
        MostPositive = 10,
        LeastPositive = 11,
        Forms = 12,
        None = 13
    }
    /// <summary>
    /// Numbers follow declaration order, so ContBUSkipBU is 6, and inserting a member before it
    /// renumbers it.
    /// </summary>
    public enum MessageBoxButtonEx
    {
        OK,
        OKCancel,
        AbortRetryIgnore,
        YesNoCancel,
        YesNo,
        RetryCancel,
        ContBUSkipBU        // Continue for BulkUpdate / Skip for BulkUpdate
    }
    public enum SizeIcon
    {
        /// <summary>
        /// Display names come from DataAnnotations. ExtraLarge is 0 and so is the default.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Display(Name = "Extra large icons")]
        ExtraLarge = 0,
        [System.ComponentModel.DataAnnotations.Display(Name = "Large icons")]
        Large = 1,
        [System.ComponentModel.DataAnnotations.Display(Name = "Medium icons")]
        Medium = 2
    }
}
