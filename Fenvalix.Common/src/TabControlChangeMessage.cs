/*
 * Names a tab control and its active tab, each null when not set.
 */
namespace Fenvalix.Common
{
    public class TabControlChangeMessage
    {
        public string? TabControlName { get; set; }
        public string? ActiveTabName { get; set; }
    }
}
