namespace Fenvalix.ReportService
{
    /// <summary>
    /// Which rows a list data source returns; the values are the filter modes its constructor
    /// takes (0 selections, 1 filter, 2 full list), and each returned row keeps its mode as
    /// DisplayLevel.
    /// </summary>
    public enum EReportFilterModes
    {
        AllSelected = 0,
        FilterOnly = 1,
        FullList = 2
    }
}
