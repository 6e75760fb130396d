/*
 * Usage categories; ExtendedValue is hidden from browsable lists.
 */
using System.ComponentModel;
namespace Fenvalix.Common
{
    public enum EUsageCategory
    {
        Normal,
        General,
        Remark,
        [Browsable(false)] ExtendedValue
    }
}
