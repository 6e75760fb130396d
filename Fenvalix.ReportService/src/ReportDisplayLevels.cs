namespace Fenvalix.ReportService
{
    /// <summary>
    /// Display level a list data source gives its rows: detail rows when filtering is on, all
    /// content when it is off.
    /// </summary>
    public enum ReportDisplayLevels
    {
        DETAIL_1 = 1,
        ALLCONTENT_2 = 2
    }
}
