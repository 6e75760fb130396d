/*
 * Pairs an earlier and a later year with a display label.
 */
namespace Fenvalix.Common;

public class CensusYearRange
{
    public long EarlyYear { get; set; }
    public long LaterYear { get; set; }
    public string YearRangeLabel { get; set; }
}
