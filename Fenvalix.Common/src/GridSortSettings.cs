/*
 * Serializable pair of a column mapping name and an integer sort direction.
 */
namespace Fenvalix.Common
{
    [System.Serializable]
    public class GridSortSettings
    {
        public string MappingName
        { get; set; }
        public int SortDir
        { get; set; }
    }

}
