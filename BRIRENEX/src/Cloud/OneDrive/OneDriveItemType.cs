/*
 * Item kinds as single bits, so Albums|Photos gives nine.
 */
using System;

namespace BRIRENEX.Cloud.OneDrive
{
    [Flags]
    public enum OnedriveItemType
    {
        Albums = 1,
        Audio = 2,
        Folders = 4,
        Photos = 8,
        Videos = 16
    }
}
