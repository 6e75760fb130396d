/*
 * Sex values; Unknown is last at 2, while Male is the default 0.
 */
namespace Fenvalix.Common
{
    public enum ESex
    {
        Male,
        Female,
        Unknown
    }
}
