using Fenvalix.Common;

namespace Fenvalix.DataService
{
    /// <summary>
    /// A document's own grid layout, stored as JSON in the document's CUSTOMCOLUMNS: one
    /// DocGridPage for each page of its template.
    /// </summary>
    public class CustomDocSettings
    {
        public DocGridPage[] GridPages { get; set; }
    }

    /// <summary>
    /// The columns and the sort order of one template page's grid.
    /// </summary>
    public class DocGridPage
    {
        public int Page { get; set; }
        public GridColumnSettings[] Columns { get; set; }
        public GridSortSettings[] SortDescriptions { get; set; }
    }

    /// <summary>
    /// One grid column by its field name: width (with the unit type of a grid length) and
    /// visibility.
    /// </summary>
    public class GridColumnSettings
    {
        public string MappingName { get; set; }
        public double Width { get; set; }
        public int UnitType { get; set; }
        public bool Visible { get; set; }
    }
}
