/*
 * Pairs a record type string with a title.
 */
namespace Fenvalix.Common;

public class InfoTypeUsageModel
{
    public string RecType { get; set; }
    public string Title { get; set; }
}
