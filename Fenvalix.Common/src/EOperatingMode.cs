/*
 * Three operating modes: Basic at 0, Researcher at 1 and Pro at 2.
 */
namespace Fenvalix.Common
{
    public enum EOperatingMode
    {
        Basic,
        Researcher,
        Pro
    }
}
