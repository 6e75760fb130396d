/*
 * Describes one conditional-format rule: the condition type, the measure, row and column names,
 * and the name of a predefined format.
 */
namespace Fenvalix.Common;

public class FormatConditionItem
{
    public FormatConditionType Type { get; set; }
    public string MeasureName { get; set; }
    public string RowName { get; set; }
    public string ColumnName { get; set; }
    public string PredefinedFormatName { get; set; }
}
