/*
 * Pairs property names with comparers. The collection looks up a comparer by property name.
 */
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Fenvalix.Common
{
    public class SortComparer
    {
        public string PropertyName { get; set; }
        public IComparer<object> Comparer { get; set; }
    }

    public class SortComparers : ObservableCollection<SortComparer>
    {
        /// <summary>
        /// The comparison is exact and case-sensitive. The first entry with a matching name wins,
        /// and null means no custom comparer is registered.
        /// </summary>
        public IComparer<object> GetComparer(string propertyName)
        {
            foreach (SortComparer comp in this)
            {
                if (comp.PropertyName == propertyName)
                    return comp.Comparer;
            }
            return null;

        }
    }
}
