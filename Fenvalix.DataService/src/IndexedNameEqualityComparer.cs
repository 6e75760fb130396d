/*
 * Compares indexed name list items by name alone, ignoring case, so hash-based collections treat
 * differently cased names as one.
 */
using Fenvalix.Common;
using System;
using System.Collections.Generic;

namespace Fenvalix.DataService
{
    public class IndexedNameEqualityComparer : IEqualityComparer<IndexedNameListItem>
    {
        public bool Equals(IndexedNameListItem x, IndexedNameListItem y)
        {
            return String.Compare(x.Name, y.Name, true) == 0;
        }

        public int GetHashCode(IndexedNameListItem obj)
        {
            if(obj == null)
            {
                return 0;
            }
            // Lowercasing keeps hashes consistent with the case-insensitive Equals, so "Abc" and
            // "ABC" hash alike.
            return obj.Name.ToLower().GetHashCode();
        }
    }
}
