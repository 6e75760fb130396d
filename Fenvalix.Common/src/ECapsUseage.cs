/*
 * Capitalisation modes valued 0 to 9, with Mixed as the zero default.
 */
namespace Fenvalix.Common
{
    public enum ECapsUseage : int
    {
        Mixed = 0,
        Upper,
        Lower,
        AllCaps,
        Always,
        FirstLettersCaps,
        Never,
        NoCaps,
        None,
        ProperName
    }
}
