/*
 * Pairs a value string with an extended hint string.
 */
namespace Fenvalix.Common;

public class MemberCount
{
    public string Value { get; set; }
    public string ExtdHint { get; set; }
}
