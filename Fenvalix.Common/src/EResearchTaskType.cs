/*
 * Research task kinds; Primary is hidden from browsable lists.
 */
using System.ComponentModel;
namespace Fenvalix.Common
{
    public enum EResearchTaskType
    {
        Search,
        Analysis,
        Other,
        [Browsable(false)] Primary
    }
}
