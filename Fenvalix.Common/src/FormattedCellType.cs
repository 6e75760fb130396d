/*
 * Cell formatting kinds for header rows, header columns and stacked headers.
 */
namespace Fenvalix.Common
{
    public enum FormattedCellType
    {
        None,
        HeaderRow,
        HeaderCol,
        StackedHeaderRow,
        StackedHeaderColumn
    }
}
