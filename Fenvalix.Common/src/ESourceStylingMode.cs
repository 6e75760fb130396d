/*
 * Source styling modes, from PlainText at 0 to Spaces at 4.
 */
namespace Fenvalix.Common
{
    public enum ESourceStylingMode
    {
        PlainText,
        Html,
        RichText,
        CITATION,
        Spaces
    }
}
