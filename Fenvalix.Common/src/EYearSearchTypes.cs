/*
 * Year search conditions: during, before or after.
 */
namespace Fenvalix.Common
{
    public enum EYearSearchTypes
    {
        During,
        Before,
        After
    }
}
