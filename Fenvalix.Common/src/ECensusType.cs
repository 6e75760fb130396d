/*
 * Census population categories valued 0 to 3, with FreeWhite as zero.
 */
namespace Fenvalix.Common
{
    public enum ECensusType : int
    {
        FreeWhite = 0,
        FreeColored,
        Slaves,
        OtherFree
    }
}
