/*
 * Declares two plain data holders with no logic; both carry a condition type, an integer condition
 * and a mapping name, the first as public fields and the second as settable properties.
 */
using Fenvalix.Common;
using System.Collections.Generic;

namespace Fenvalix.MainApp
{
    public class OptionListItem
    {
        public object Header;
        public EToolPanelConditionTypes ConditionType;
        public int DefaultCondition;
        public string MappingName;
    }

    public class SearchParameterItem
    {
        public bool Include { get; set; }

        public string SearchText { get; set; }

        public EToolPanelConditionTypes ConditionType { get; set; }

        public int SearchCondition { get; set; }

        public string ColumnLabel { get; set; }

        /// <summary>
        /// Not initialized here, so it stays null until a caller assigns a list.
        /// </summary>
        public List<string> CriteriaList { get; set; }

        public string MappingName { get; set; }
        public bool IncludeBlanks { get; set; }
    }
}
