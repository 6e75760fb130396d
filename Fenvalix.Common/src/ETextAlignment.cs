/*
 * Text alignment: Left at 0, then Center and Right.
 */
namespace Fenvalix.Common
{
    public enum ETextAlignment
    {
        Left,
        Center,
        Right
    }
}
